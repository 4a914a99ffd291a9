Namespace DataServer

''' <summary>
''' Friend fields are set only within this assembly; unset fields stay 0 or Nothing.
''' </summary>
Public Class DataConnectionQuery

    ''' <summary>
    ''' row of connection that failed
    ''' </summary>
    Friend Index As Integer
    ''' <summary>
    ''' connection that failed
    ''' </summary>
    Friend Connection As DataConnection

    ''' <summary>
    ''' query that failed
    ''' </summary>
    Friend Query As DataConnection

End Class

End Namespace
