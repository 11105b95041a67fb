' Professional tool strip renderer that uses the custom toolbar colour table, square corners and
' separators painted from a bitmap resource.
Imports System.Windows.Forms

Public Class ToolStripRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        MyBase.New(New ToolbarColourTable)
        Me.RoundedEdges = False
    End Sub

    ''' <summary>
    ''' Replaces the base separator drawing entirely with the resource image.
    ''' </summary>
    Protected Overrides Sub OnRenderSeparator(e As System.Windows.Forms.ToolStripSeparatorRenderEventArgs)
        e.Graphics.DrawImage(My.Resources.toolbar_separator, 0, 0)
    End Sub
End Class
