' Describes a template whose data path and file path come from an XML setting, and which, for SQL
' templates, looks up the column names of a configured view. Setting, GetTypeKey, LoadFromDB, ID
' and TemplateType come from BaseTemplate. The properties here read them lazily and keep the first
' non-empty result in private fields, so later reads skip the setting. Column names come from
' DBUtilities or from BaseTemplate.SQLServerGetFieldNames, chosen by a JSON connection
' description. The remaining classes are a list of templates and a mapping from a field to a SQL
' column.
Option Compare Text
Imports System
Imports System.Collections.Generic
Imports System.Data.CData.SharePoint
Imports Microsoft.SharePoint.Client
Imports System.Data.OleDb
Imports System.Data.CData.MySQL
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class Template : Inherits BaseTemplate
    Dim _DataPath As String = ""
    Dim _FilePath As String = ""
    ''' <summary>
    ''' Column-name cache; while it is empty, every read of SQLFieldNames tries the lookup again, so
    ''' a failed lookup is retried later.
    ''' </summary>
    Dim _SQLFieldNames As New List(Of String)

    Sub New()
        MyBase.New()
    End Sub

    Sub New(_Type As String)
        MyBase.New(_Type)
    End Sub

    Sub New(_ID As String, _Type As String)
        MyBase.New(_ID, _Type)

        ' Option Compare Text makes the type test case-insensitive, so "sql" also matches. Only a
        ' numeric ID loads the stored template; any other ID keeps what the base constructor set.
        If _Type = "SQL" And IsNumeric(_ID) Then
            Me.ID = CInt(_ID)
            Me.LoadFromDB()
        End If
    End Sub

    Sub New(_ID As String, _Name As String, _Description As String, _Type As String, Optional _Settings As KeyValuePair(Of String, String)() = Nothing)
        MyBase.New(_ID, _Name, _Description, _Type, _Settings)
    End Sub

    ''' <summary>
    ''' With no type key the result is an empty string. Otherwise the keyed setting is XML whose
    ''' root has a DataPath child, e.g.
    ''' &lt;Paths&gt;&lt;DataPath&gt;D&lt;/DataPath&gt;&lt;/Paths&gt; yields D. A value already
    ''' cached or assigned wins over the setting, and an empty setting returns that value unchanged.
    ''' </summary>
    Public Property DataPath As String
        Get
            Dim _Key As String = ""
            _Key = Me.GetTypeKey()
            If _Key = "" Then Return ""
            Dim _PathsXML = Setting(_Key)

            If _PathsXML = "" Then
            Else
                If _DataPath = "" Then
                    Dim _DataPathXML = New System.Xml.XmlDocument()
                    _DataPathXML.LoadXml(_PathsXML)
                    ' If the root has no DataPath element, SelectSingleNode returns Nothing and
                    ' reading InnerText throws a NullReferenceException.
                    _DataPath = _DataPathXML.DocumentElement.SelectSingleNode("DataPath").InnerText
                End If
            End If
            Return _DataPath
        End Get
        Set(value As String)
            _DataPath = value
        End Set
    End Property

    Public Property FilePath As String
        Get
            Dim _Key As String = ""
            _Key = Me.GetTypeKey()
            If _Key = "" Then Return ""

            ' This local holds the raw XML and shadows the _DataPath field, which this getter
            ' leaves untouched.
            Dim _DataPath As String = Setting(_Key)

            If _DataPath = "" Then
            Else
                If _FilePath = "" Then
                    Dim _FilePathXML = New System.Xml.XmlDocument()
                    _FilePathXML.LoadXml(_DataPath)
                    _FilePath = _FilePathXML.DocumentElement.SelectSingleNode("FilePath").InnerText
                End If
            End If
            Return _FilePath
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, which the getter treats as not cached and
            ' refills from the setting on the next read.
            If (String.IsNullOrEmpty(value)) Then
                _FilePath = ""
            Else
                _FilePath = value
            End If
        End Set
    End Property

    Public ReadOnly Property SQLFieldNames As List(Of String)
        Get
            Dim _ReturnFields As New List(Of String)

            ' The lookup runs only while the cache is empty, the template is SQL and its ID is not
            ' "0"; in every other case the list is returned as it stands.
            If Me._SQLFieldNames.Count = 0 Then
                If Me.TemplateType = TemplateTypes.SQL Then
                    If Me.ID <> "0" Then
                        Dim _SQLConnString As String = Me.Setting("DBConn")
                        Dim _SQLConnectionExtraPropertiesXML As String = Me.Setting("DBConnExtraProperties")

                        If String.IsNullOrEmpty(_SQLConnectionExtraPropertiesXML) Then
                            Try
                                ' Closing brackets in the view name are doubled so it stays one
                                ' bracketed identifier, e.g. a]b becomes [a]]b]. Any exception is
                                ' swallowed and leaves the list empty.
                                Me._SQLFieldNames = New DBUtilities(_SQLConnString).GetColumns("SELECT * FROM [" & Replace(Me.Setting("DBView"), "]", "]]") & "]")
                            Catch ex As Exception
                            End Try
                        Else
                            Dim _JSON As Object
                            ' The setting is parsed as JSON. Its DBType chooses the lookup, and a
                            ' DBType other than 1, 2 or 3 leaves the list empty.
                            _JSON = JsonConvert.DeserializeObject(_SQLConnectionExtraPropertiesXML)

                            Select Case CInt(_JSON("DBType"))
                                Case 1
                                    Try
                                        Me._SQLFieldNames = New DBUtilities(_SQLConnString).GetColumns("SELECT * FROM [" & Replace(Me.Setting("DBView"), "]", "]]") & "]")
                                    Catch ex As Exception
                                    End Try

                                Case 2
                                    ' Types 2 and 3 make the same call, passing the connection
                                    ' string and the JSON connection fields so the base class
                                    ' fills _SQLFieldNames in place.
                                    BaseTemplate.SQLServerGetFieldNames(Me._SQLFieldNames, _SQLConnString, _JSON("AuthScheme"), _
                                                                    _JSON("Server"), _
                                                                    _JSON("Port"), _
                                                                    _JSON("Database"), _
                                                                    _JSON("User"), _
                                                                    _JSON("Password"), _
                                                                    _JSON("UseIntegratedSecurity"), _
                                                                    _JSON("IntegratedSecurityDomain"), _
                                                                    _JSON("IntegratedSecurityUser"), _
                                                                    _JSON("IntegratedSecurityPassword"), _
                                                                    _JSON("View"))

                                Case 3
                                    BaseTemplate.SQLServerGetFieldNames(Me._SQLFieldNames, _SQLConnString, _JSON("AuthScheme"), _
                                                                    _JSON("Server"), _
                                                                    _JSON("Port"), _
                                                                    _JSON("Database"), _
                                                                    _JSON("User"), _
                                                                    _JSON("Password"), _
                                                                    _JSON("UseIntegratedSecurity"), _
                                                                    _JSON("IntegratedSecurityDomain"), _
                                                                    _JSON("IntegratedSecurityUser"), _
                                                                    _JSON("IntegratedSecurityPassword"), _
                                                                    _JSON("View"))
                            End Select
                        End If
                    End If
                End If
            Else
                _ReturnFields = Me._SQLFieldNames
            End If

            ' The cached list itself is returned, so a caller that changes it changes what later
            ' reads see.
            Return Me._SQLFieldNames
        End Get
    End Property
End Class

Public Class TemplateCollection
    Inherits List(Of Template)

End Class

Public Class FieldMapping
End Class


''' <summary>
''' Pairs a template field name with a SQL column name; both start as empty strings rather than
''' Nothing.
''' </summary>
Public Class SQLColumnMapping
    Inherits FieldMapping

    Dim _FieldName As String = ""
    Dim _SQLColumnName As String = ""

    Public Property FieldName() As String
        Get
            Return _FieldName
        End Get
        Set(value As String)
            _FieldName = value
        End Set
    End Property

    Public Property SQLColumnName() As String
        Get
            Return _SQLColumnName
        End Get
        Set(value As String)
            _SQLColumnName = value
        End Set
    End Property
End Class
