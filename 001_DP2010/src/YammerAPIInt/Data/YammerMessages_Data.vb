Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Namespace YammerAPIInt.Data
''' <summary>
''' One group as the groups list returns it. Only members marked DataMember are read, under the
''' key given in Name.
''' </summary>
<DataContract()>
Public Class YammerGroup
    ''' <summary>
    ''' The serializer writes through the ID property into this field, so a group whose JSON lacks
    ''' the "id" key keeps the Long default of 0.
    ''' </summary>
    Private m_ID As Long
    <DataMember(Name:="id")>
    Public Property ID() As Long
        Get
            Return Me.m_ID
        End Get
        Set(value As Long)
            m_ID = value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing when the "name" key is absent or null.
    ''' </summary>
    Private m_Name As String
    <DataMember(Name:="name")>
    Public Property Name() As String
        Get
            Return Me.m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property
    Private m_FullName As String
    <DataMember(Name:="full_name")>
    Public Property FullName() As String
        Get
            Return Me.m_FullName
        End Get
        Set(value As String)
            m_FullName = value
        End Set
    End Property
End Class

''' <summary>
''' A page of messages, as a group's or the network's message list returns it.
''' </summary>
<DataContract()>
Public Class YammerMessages
    ''' <summary>
    ''' Stays Nothing, not an empty list, when the JSON has no "messages" key, so a loop over
    ''' Messages needs a Nothing check first; "messages": [] gives an empty list instead.
    ''' </summary>
    Private m_Messages As List(Of YammerMessage)
    <DataMember(Name:="messages")>
    Public Property Messages() As List(Of YammerMessage)
        Get
            Return Me.m_Messages
        End Get
        Set(value As List(Of YammerMessage))
            m_Messages = value
        End Set
    End Property
End Class

''' <summary>
''' One message. CreatedAt keeps the text the service sends (such as "2014/01/14 20:21:03
''' +0000"); RepliedToID is Nothing for a message that starts a thread.
''' </summary>
<DataContract()>
Public Class YammerMessage
    Private m_ID As Long
    <DataMember(Name:="id")>
    Public Property ID() As Long
        Get
            Return Me.m_ID
        End Get
        Set(value As Long)
            m_ID = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as the raw string: no date conversion happens here, so the service's own format reaches
    ''' every reader unchanged.
    ''' </summary>
    Private m_CreatedAt As String
    <DataMember(Name:="created_at")>
    Public Property CreatedAt() As String
        Get
            Return Me.m_CreatedAt
        End Get
        Set(value As String)
            m_CreatedAt = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing when "body" is absent, so reading MessageContent.PlainText needs a Nothing check on
    ''' MessageContent first.
    ''' </summary>
    Private m_MessageContent As YammerMessageContent
    ''' <summary>
    ''' Filled from the key "body".
    ''' </summary>
    <DataMember(Name:="body")>
    Public Property MessageContent() As YammerMessageContent
        Get
            Return Me.m_MessageContent
        End Get
        Set(value As YammerMessageContent)
            m_MessageContent = value
        End Set
    End Property
    Private m_MessageType As String
    <DataMember(Name:="message_type")>
    Public Property MessageType() As String
        Get
            Return Me.m_MessageType
        End Get
        Set(value As String)
            m_MessageType = value
        End Set
    End Property
    Private m_Url As String
    <DataMember(Name:="url")>
    Public Property Url() As String
        Get
            Return Me.m_Url
        End Get
        Set(value As String)
            m_Url = value
        End Set
    End Property
    ''' <summary>
    ''' Nullable so that a JSON null or a missing key gives Nothing; a plain Long would give 0 and
    ''' make a thread's first message look like a reply to message 0.
    ''' </summary>
    Private m_RepliedToID As Nullable(Of Long)
    <DataMember(Name:="replied_to_id")>
    Public Property RepliedToID() As Nullable(Of Long)
        Get
            Return Me.m_RepliedToID
        End Get
        Set(value As Nullable(Of Long))
            m_RepliedToID = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing when the key is absent; an empty list when the message has "attachments": [].
    ''' </summary>
    Private m_Attachments As List(Of YammerAttachment)
    <DataMember(Name:="attachments")>
    Public Property Attachments() As List(Of YammerAttachment)
        Get
            Return Me.m_Attachments
        End Get
        Set(value As List(Of YammerAttachment))
            m_Attachments = value
        End Set
    End Property
End Class

''' <summary>
''' Only the "plain" key of a message body is mapped; any other key inside "body" is passed over.
''' </summary>
<DataContract()>
Public Class YammerMessageContent
    Private m_PlainText As String
    <DataMember(Name:="plain")>
    Public Property PlainText() As String
        Get
            Return Me.m_PlainText
        End Get
        Set(value As String)
            m_PlainText = value
        End Set
    End Property
End Class

''' <summary>
''' Only the "web_url" key of an attachment is mapped.
''' </summary>
<DataContract()>
Public Class YammerAttachment
    Private m_WebUrl As String
    <DataMember(Name:="web_url")>
    Public Property WebUrl() As String
        Get
            Return Me.m_WebUrl
        End Get
        Set(value As String)
            m_WebUrl = value
        End Set
    End Property
End Class

''' <summary>
''' Reads one object of a DataContract class from JSON text. Keys the class does not name are
''' passed over.
''' </summary>
Public Class SerializedJson(Of T)
    ''' <summary>
    ''' The text is turned into UTF-8 bytes because the serializer reads from a stream; a Nothing
    ''' Json makes GetBytes throw ArgumentNullException, and text that is not valid JSON for T makes
    ''' ReadObject throw.
    ''' </summary>
    Public Shared Function GetInstanceFromJson(ByVal Json As String) As T
        Using Stream As New MemoryStream(Encoding.UTF8.GetBytes(Json))
            ' ReadObject returns Object, so the cast gives back T; the Using block disposes the
            ' stream whether the read returns or throws.
            Return CType(New DataContractJsonSerializer(GetType(T)).ReadObject(Stream), T)
        End Using
    End Function
End Class
End Namespace
