''' <summary>
''' Gives typed access to the add-in's ribbons. Ribbon1 fetches the Ribbon instance through
''' RibbonCollectionBase.GetRibbon, and the constructor hands the RibbonFactory to that base class,
''' which owns the ribbon instances.
''' </summary>
<Global.System.Diagnostics.DebuggerNonUserCode()> _
<Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")> _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Global.Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    <Global.System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property Ribbon1() As Global.DP2010.Ribbon
        Get
            Return MyBase.GetRibbon(Of Global.DP2010.Ribbon)()
        End Get
    End Property

    Friend Sub New(ByVal factory As Global.Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
