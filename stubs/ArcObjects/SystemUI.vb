' Stand-in for ArcObjects (part of the host ArcMap), not the real library: the command that ArcMap puts on a toolbar.
Namespace ESRI.ArcGIS.SystemUI

    ''' <summary>ArcMap creates the command, hands it the application once (OnCreate) and calls OnClick on each click.</summary>
    Public Interface ICommand
        ReadOnly Property Caption As String
        ReadOnly Property Tooltip As String
        ReadOnly Property Enabled As Boolean
        Sub OnCreate(hook As Object)
        Sub OnClick()
    End Interface

End Namespace
