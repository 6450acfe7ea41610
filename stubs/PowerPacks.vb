' Stand-in for Microsoft.VisualBasic.PowerPacks (not to be had here): the ShapeContainer,
' Shape and RectangleShape that fNode.Designer.vb uses. The container draws its rectangles.
Namespace Global.Microsoft.VisualBasic.PowerPacks

    Public Class Shape
        Public Property Name As String
        Public Property BackColor As Color
        Public Property BorderColor As Color
        Public Property BorderWidth As Integer = 1
        Public Property Location As Point
        Public Property Size As Size
    End Class

    Public Class RectangleShape
        Inherits Shape
    End Class

    Public Class ShapeContainer
        Inherits UserControl

        Public ReadOnly Property Shapes As New List(Of Shape)

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            For Each s As Shape In Shapes
                Using p As New Pen(s.BorderColor, s.BorderWidth)
                    e.Graphics.DrawRectangle(p, New Rectangle(s.Location, s.Size))
                End Using
            Next
        End Sub

    End Class

End Namespace
