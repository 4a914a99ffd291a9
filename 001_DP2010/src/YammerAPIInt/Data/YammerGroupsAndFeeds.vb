' Plain data-contract class describing one group or feed entry. Each property is backed by a
' private field and mapped by DataMember to a lowercase, underscore-separated key such as
' select_name or ordering_index. The serializer matches keys by these Name strings, so renaming a
' property keeps the mapping, but editing a Name string changes which key is read and written.
Imports System.Runtime.Serialization
Imports System

Namespace YammerAPIInt.Data
<DataContract()>
Public Class YammerGroupsAndFeeds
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
    Private m_SelectName As String
    <DataMember(Name:="select_name")>
    Public Property SelectName() As String
        Get
            Return Me.m_SelectName
        End Get
        Set(value As String)
            m_SelectName = value
        End Set
    End Property
    Private m_Type As String

    <DataMember(Name:="type")>
    Public Property Type() As String
        Get
            Return Me.m_Type
        End Get
        Set(value As String)
            m_Type = value
        End Set
    End Property
    Private m_Description As String
    ''' <summary>
    ''' The key is feed_description, not description, so input with a plain description key leaves
    ''' this property Nothing.
    ''' </summary>
    <DataMember(Name:="feed_description")>
    Public Property Description() As String
        Get
            Return Me.m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property
    Private m_OrderingIndex As Integer
    <DataMember(Name:="ordering_index")>
    Public Property OrderingIndex() As Integer
        Get
            Return Me.m_OrderingIndex
        End Get
        Set(value As Integer)
            m_OrderingIndex = value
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
    Private m_GroupID As String
    ''' <summary>
    ''' Kept as a string, so the identifier passes through without numeric conversion.
    ''' </summary>
    <DataMember(Name:="group_id")>
    Public Property GroupID() As String
        Get
            Return Me.m_GroupID

        End Get
        Set(value As String)
            m_GroupID = value
        End Set
    End Property
    Private m_IsPrivate As Boolean
    ''' <summary>
    ''' Maps the key private onto IsPrivate. A missing key leaves the property False.
    ''' </summary>
    <DataMember(Name:="private")>
    Public Property IsPrivate() As Boolean
        Get
            Return Me.m_IsPrivate
        End Get
        Set(value As Boolean)
            m_IsPrivate = value
        End Set
    End Property
End Class
End Namespace
