' Stand-in for the Visual Basic Power Packs (Microsoft.VisualBasic.PowerPacks), which can't be had
' here. It holds only what GARVEVEL_APP.Designer.vb uses: a container control that paints the border
' of each rectangle it holds.

Namespace Microsoft.VisualBasic.PowerPacks

    Public MustInherit Class Shape
        Public Property Name As String

        Friend MustOverride Sub Draw(ByVal g As Graphics)
    End Class

    Public Class RectangleShape
        Inherits Shape

        Public Property BorderColor As Color = Color.Black
        Public Property Location As Point
        Public Property Size As Size

        Friend Overrides Sub Draw(ByVal g As Graphics)
            Using borderPen As New Pen(BorderColor)
                g.DrawRectangle(borderPen, New Rectangle(Location, Size))
            End Using
        End Sub
    End Class

    Public Class ShapeContainer
        Inherits Control

        Public ReadOnly Property Shapes As New List(Of Shape)

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each item As Shape In Shapes
                item.Draw(e.Graphics)
            Next
        End Sub
    End Class

End Namespace
