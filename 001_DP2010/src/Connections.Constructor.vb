' Builds the connections form's tree of data source types when the form is constructed. Each group
' and child node is keyed by a type code constant and stored in a field so other code can find it.
' Where the OPC entry goes depends on the industrial capability flag. Once the tree is filled, the
' first node is selected and cross-thread control checks are turned off.
Partial Public Class Connections
    Inherits System.Windows.Forms.Form

#Region " Controls "

#End Region

#Region " Members "

#End Region

#Region " Constants "

#End Region

#Region " Methods "

	Public Sub New()
		MyBase.New()
		InitializeComponent()
		With Me.TreeViewConnections
			' With the industrial capability flag set, OPC is added first and becomes Nodes(0).
			' Without it, a differently labelled OPC entry is added near the end instead.
			If _ProductCapabilities_Industrial Then
				tnOPC = .Nodes.Add(ccTypeCodeOPC, "OPC (OLE for Process Control)")
			End If
			tnDynamicElements = .Nodes.Add(ccTypeCodeDynamicElements, "DataPoint Providers")
			tnDynamicLikes = tnDynamicElements.Nodes.Add(ccTypeCodeDynamicLikes, "Facebook Page")
			tnDynamicNews2 = tnDynamicElements.Nodes.Add(ccTypeCodeDynamicNews2, "News (RSS)")
			tnDynamicWeatherForecastIO = tnDynamicElements.Nodes.Add(ccTypeCodeDynamicWeatherForecastIO, "Weather by Dark Sky")
			tnDataPointWeather = tnDynamicElements.Nodes.Add(ccTypeCodeDataPointWeather, "Weather")
			' This node is created without a parent, so it never shows in the tree even though the
			' field is set.
			tnDynamicWeather = New TreeNode()
			tnGroupGoogle = .Nodes.Add(ccTypeCodeGoogle, "Google")
			tnGoogleCalendar = tnGroupGoogle.Nodes.Add(ccTypeCodeGoogleCalendar, "Google Calendar")
			tnGoogleSheets = tnGroupGoogle.Nodes.Add(ccTypeCodeGoogleSheets, "Google Sheets")
			tnGroupMicrosoft = .Nodes.Add(ccTypeCodeGroupMicrosoft, "Microsoft")
			tnMicrosoftAccess = tnGroupMicrosoft.Nodes.Add(ccTypeCodeMicrosoftAccess, "Microsoft Access")
			tnExcel = tnGroupMicrosoft.Nodes.Add(ccTypeCodeExcel, "Microsoft Excel")
			tnMicrosoftExchange = tnGroupMicrosoft.Nodes.Add(ccTypeCodeMicrosoftExchange, "Microsoft Exchange")
			tnMicrosoftOutlook = tnGroupMicrosoft.Nodes.Add(ccTypeCodeMicrosoftOutlook, "Microsoft Outlook")
			tnMicrosoftSharePoint = tnGroupMicrosoft.Nodes.Add(ccTypeCodeMicrosoftSharePoint, "Microsoft SharePoint")
			tnMicrosoftSQLServer = tnGroupMicrosoft.Nodes.Add(ccTypeCodeMicrosoftSQLServer, "Microsoft SQL Server")
			tnMicrosoftYammer = tnGroupMicrosoft.Nodes.Add(ccTypeCodeMicrosoftYammer, "Microsoft Yammer")
			tnMySQL = .Nodes.Add(ccTypeCodeMySQL, "MySQL")
			tnOracle = .Nodes.Add(ccTypeCodeOracle, "Oracle")
			' ODBC, XML, Twitter and JSON use their type code as display text, so changing those
			' constants also changes the visible labels.
			tnODBC = .Nodes.Add(ccTypeCodeODBC, ccTypeCodeODBC)
			tnOLEDB = .Nodes.Add(ccTypeCodeOLEDB, "OLE DB")
			tnTextfile = .Nodes.Add(ccTypeCodeText, "Text files")
			tnXML = .Nodes.Add(ccTypeCodeXML, ccTypeCodeXML)
			tnTwitter = .Nodes.Add(ccTypeCodeTwitter, ccTypeCodeTwitter)
			tnJSON = .Nodes.Add(ccTypeCodeJSON, ccTypeCodeJSON)
			tnoData = .Nodes.Add(ccTypeCodeoData, "oData")

			' OPC works in Industrial version only
			If Not _ProductCapabilities_Industrial Then
				tnOPC = .Nodes.Add(ccTypeCodeOPC, "OPC (Industrial edition only)")
			End If

			' The older RSS providers sit here, apart from the newer News (RSS) entry under
			' DataPoint Providers.
			tnObsoleteDataProviders = .Nodes.Add(ccTypeCodeObsoleteDataProviders, "Older data providers")
			tnRSSFeed = tnObsoleteDataProviders.Nodes.Add(ccTypeCodeRSS, "RSS (v1)")
			tnDynamicNews = tnObsoleteDataProviders.Nodes.Add(ccTypeCodeDynamicNews, "RSS (v2)")

			' Nodes(0) is OPC in the industrial case and the DataPoint Providers group otherwise.
			.SelectedNode = .Nodes(0)
		End With
		' Any exception from setting the flag is swallowed, so construction always finishes.
		Try
			System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
		Catch ex As Exception
		End Try
	End Sub

#End Region

End Class
