Imports System.Net.Http

Namespace DataProvider

    ''' <summary>
    ''' The message handler the weather provider sends its query service requests through. That
    ''' service signs requests with the application's OAuth consumer key, which is not part of the
    ''' sources: this stand-in passes each request on to the inner handler as it is.
    ''' </summary>
    Public Class OAuthMessageHandler
        Inherits DelegatingHandler

        Public Sub New(ByVal InnerHandler As HttpMessageHandler)
            MyBase.New(InnerHandler)
        End Sub

    End Class

End Namespace
