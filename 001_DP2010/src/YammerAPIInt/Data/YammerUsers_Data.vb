' Data-contract classes for a user's contact details. YammerContactInfo holds lists of
' YammerEmailAddresses and YammerPhoneNumbers plus one YammerIM, and each is mapped by DataMember
' to a lowercase key such as email_addresses or has_fake_email. The serializer builds the nested
' objects from the matching keys, and each class pairs a private field with a public property.
Imports System.Runtime.Serialization
Imports System
Imports System.Collections.Generic

Namespace YammerAPIInt.Data
<DataContract()>
Public Class YammerContactInfo
    Private m_HasFakeEmail As Boolean
    <DataMember(Name:="has_fake_email")>
    Public Property HasFakeEmail() As Boolean
        Get
            Return Me.m_HasFakeEmail
        End Get
        Set(value As Boolean)
            m_HasFakeEmail = value
        End Set
    End Property
    Private m_EmailAddresses As List(Of YammerEmailAddresses)
    <DataMember(Name:="email_addresses")>
    Public Property EmailAddresses() As List(Of YammerEmailAddresses)
        Get
            Return Me.m_EmailAddresses
        End Get
        Set(value As List(Of YammerEmailAddresses))
            m_EmailAddresses = value
        End Set
    End Property
    Private m_PhoneNumbers As List(Of YammerPhoneNumbers)
    ''' <summary>
    ''' Each list entry is mapped through the number and type keys of YammerPhoneNumbers.
    ''' </summary>
    <DataMember(Name:="phone_numbers")>
    Public Property PhoneNumbers() As List(Of YammerPhoneNumbers)
        Get
            Return Me.m_PhoneNumbers
        End Get
        Set(value As List(Of YammerPhoneNumbers))
            m_PhoneNumbers = value
        End Set
    End Property
    Private m_IM As YammerIM
    <DataMember(Name:="im")>
    Public Property IM() As YammerIM
        Get
            Return Me.m_IM
        End Get
        Set(value As YammerIM)
            m_IM = value
        End Set
    End Property
    ''' <summary>
    ''' Starts with empty lists and an empty YammerIM, so code that builds an object by hand can add
    ''' to them at once. DataContractSerializer does not run constructors while deserializing, so on
    ''' that path these members stay Nothing unless their keys are present.
    ''' </summary>
    Public Sub New()
        EmailAddresses = New List(Of YammerEmailAddresses)
        PhoneNumbers = New List(Of YammerPhoneNumbers)
        IM = New YammerIM
    End Sub
End Class
<DataContract()>
Public Class YammerEmailAddresses
    Private m_Address As String
    <DataMember(Name:="address")>
    Public Property Address() As String
        Get
            Return Me.m_Address
        End Get
        Set(value As String)
            m_Address = value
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

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets both properties in one call. The parameterless constructor leaves them Nothing.
    ''' </summary>
    Public Sub New(address As String, type As String)
        Me.Address = address
        Me.Type = type
    End Sub
End Class
<DataContract()>
Public Class YammerPhoneNumbers
    Public Sub New()
    End Sub
    Private m_PhoneNumber As String
    ''' <summary>
    ''' The key is number, while the property is named PhoneNumber.
    ''' </summary>
    <DataMember(Name:="number")>
    Public Property PhoneNumber() As String
        Get
            Return Me.m_PhoneNumber
        End Get
        Set(value As String)
            m_PhoneNumber = value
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

End Class
<DataContract()>
Public Class YammerIM
    Public Sub New()
    End Sub
    Private m_Provider As String
    <DataMember(Name:="provider")>
    Public Property Provider() As String
        Get
            Return Me.m_Provider
        End Get
        Set(value As String)
            m_Provider = value
        End Set
    End Property
    Private m_UserName As String
    ''' <summary>
    ''' The key is username, all lowercase.
    ''' </summary>
    <DataMember(Name:="username")>
    Public Property UserName() As String
        Get
            Return Me.m_UserName
        End Get
        Set(value As String)
            m_UserName = value
        End Set
    End Property
End Class
End Namespace
