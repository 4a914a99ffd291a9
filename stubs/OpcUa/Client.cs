// Stand-in for the OPC UA client library's session layer (namespaces Opc.Ua.Client and
// Opc.Ua.Configuration), as far as 001_DP2010's OPC provider calls it. OPC UA is a binary
// protocol to devices and their servers that no stand-in speaks here: the configuration and the
// subscription objects are kept as set, and every call that would reach a server (selecting an
// endpoint, creating a session, browsing, reading) fails with BadNotConnected.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Opc.Ua.Client
{
    static class NoServer
    {
        internal static ServiceResultException Error(string what) =>
            new ServiceResultException(StatusCodes.BadNotConnected, what + ": no OPC UA server can be reached here (the OPC UA client is a stand-in).");
    }

    public static class CoreClientUtils
    {
        public static EndpointDescription SelectEndpoint(string discoveryUrl, bool useSecurity, int operationTimeout) =>
            throw NoServer.Error("Select endpoint " + discoveryUrl);
    }

    public static class ClientBase
    {
        /// <summary>Throws when a service returned another number of results than it was asked for.</summary>
        public static void ValidateResponse(IList response, IList request)
        {
            if (response == null || response.Count != request.Count)
                throw new ServiceResultException(StatusCodes.BadUnexpectedError, "The response does not match the request.");
        }

        public static void ValidateDiagnosticInfos(DiagnosticInfoCollection response, IList request)
        {
            if (response != null && response.Count > 0 && response.Count != request.Count)
                throw new ServiceResultException(StatusCodes.BadUnexpectedError, "The diagnostics do not match the request.");
        }
    }

    public class Session
    {
        readonly List<Subscription> _subscriptions = new List<Subscription>();

        Session() { }

        public static Task<Session> Create(ApplicationConfiguration configuration, ConfiguredEndpoint endpoint, bool updateBeforeConnect,
            bool checkDomain, string sessionName, uint sessionTimeout, UserIdentity identity, IList<string> preferredLocales) =>
            throw NoServer.Error("Create session " + sessionName);

        public Subscription DefaultSubscription { get; } = new Subscription();
        public int SubscriptionCount => _subscriptions.Count;
        /// <summary>
        /// Always returns true and adds the subscription again if it is already there, even null;
        /// the library returns false for a subscription it already holds, throws on null, and ties
        /// the subscription to this session.
        /// </summary>
        public bool AddSubscription(Subscription subscription) { _subscriptions.Add(subscription); return true; }
        /// <summary>
        /// Only empties the subscription list; the library's Close also asks the server to end the
        /// session.
        /// </summary>
        public void Close() => _subscriptions.Clear();

        public void Browse(object requestHeader, object view, uint maxResultsToReturn, BrowseDescriptionCollection nodesToBrowse,
            out BrowseResultCollection results, out DiagnosticInfoCollection diagnosticInfos) => throw NoServer.Error("Browse");

        public void BrowseNext(object requestHeader, bool releaseContinuationPoints, ByteStringCollection continuationPoints,
            out BrowseResultCollection results, out DiagnosticInfoCollection diagnosticInfos) => throw NoServer.Error("Browse next");

        public void Read(object requestHeader, double maxAge, TimestampsToReturn timestampsToReturn, ReadValueIdCollection nodesToRead,
            out DataValueCollection results, out DiagnosticInfoCollection diagnosticInfos) => throw NoServer.Error("Read");
    }

    public class Subscription
    {
        readonly List<MonitoredItem> _items = new List<MonitoredItem>();

        public Subscription() { }
        public Subscription(Subscription template)
        {
            PublishingEnabled = template.PublishingEnabled;
            PublishingInterval = template.PublishingInterval;
            KeepAliveCount = template.KeepAliveCount;
            LifetimeCount = template.LifetimeCount;
            MaxNotificationsPerPublish = template.MaxNotificationsPerPublish;
            Priority = template.Priority;
        }

        public bool PublishingEnabled { get; set; }
        public int PublishingInterval { get; set; }
        public uint KeepAliveCount { get; set; }
        public uint LifetimeCount { get; set; }
        public uint MaxNotificationsPerPublish { get; set; }
        public byte Priority { get; set; }
        public MonitoredItem DefaultItem { get; } = new MonitoredItem();

        public void Create() => throw NoServer.Error("Create subscription");
        public void AddItem(MonitoredItem monitoredItem) => _items.Add(monitoredItem);
        public void ApplyChanges() => throw NoServer.Error("Apply subscription changes");
    }

    public delegate void MonitoredItemNotificationEventHandler(MonitoredItem monitoredItem, MonitoredItemNotificationEventArgs e);

    public class MonitoredItemNotificationEventArgs : EventArgs
    {
        public MonitoredItemNotificationEventArgs(object notificationValue) { NotificationValue = notificationValue; }
        public object NotificationValue { get; }
    }

    public class MonitoredItem
    {
        static uint _lastClientHandle;

        public MonitoredItem() { ClientHandle = ++_lastClientHandle; }
        public MonitoredItem(MonitoredItem template) : this()
        {
            AttributeId = template.AttributeId;
            MonitoringMode = template.MonitoringMode;
            SamplingInterval = template.SamplingInterval;
            QueueSize = template.QueueSize;
            DiscardOldest = template.DiscardOldest;
        }

        public NodeId StartNodeId { get; set; }
        public uint AttributeId { get; set; } = Attributes.Value;
        public string DisplayName { get; set; }
        public MonitoringMode MonitoringMode { get; set; } = MonitoringMode.Reporting;
        public int SamplingInterval { get; set; } = -1;
        public uint QueueSize { get; set; }
        public bool DiscardOldest { get; set; } = true;
        public object Handle { get; set; }
        public uint ClientHandle { get; }

        /// <summary>
        /// Nothing here raises this event; in the library it fires as the server reports changes of
        /// the item.
        /// </summary>
        public event MonitoredItemNotificationEventHandler Notification;
    }
}

namespace Opc.Ua.Configuration
{
    public class ApplicationInstance
    {
        public ApplicationType ApplicationType { get; set; }
        public ApplicationConfiguration ApplicationConfiguration { get; private set; }

        /// <summary>Loads the client's configuration; the file must exist.</summary>
        public Task<ApplicationConfiguration> LoadApplicationConfiguration(string filePath, bool silent)
        {
            if (!System.IO.File.Exists(filePath))
                throw new ServiceResultException(StatusCodes.BadUnexpectedError, "The configuration file " + filePath + " does not exist.");
            // The file is only checked to exist and is never read, so the configuration holds just
            // the application type, where the library parses the file's settings.
            ApplicationConfiguration = new ApplicationConfiguration { ApplicationType = ApplicationType };
            return Task.FromResult(ApplicationConfiguration);
        }

        /// <summary>The stand-in holds no certificate store, so there is no certificate to check.</summary>
        public Task<bool> CheckApplicationInstanceCertificate(bool silent, ushort minimumKeySize) => Task.FromResult(true);
    }
}
