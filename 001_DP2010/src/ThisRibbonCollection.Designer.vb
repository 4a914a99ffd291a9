<System.Diagnostics.DebuggerNonUserCode(), _
 System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0")> _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Global.Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property Ribbon1() As Global.DP2010.Ribbon
        Get
            Return Me.GetRibbon(Of Global.DP2010.Ribbon)()
        End Get
    End Property

    Friend Sub New(ByVal factory As Global.Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
