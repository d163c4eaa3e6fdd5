' Stand-in for the CAD host's managed API (Autodesk.AutoCAD.Windows): a palette set is a plain window with one
' tab per added control. As in the host, a control sits only in its tab's native window (Mono's own SetParent)
' and has no .NET parent, so its Visible is its own flag whatever tab is in front and before the set is shown.
Namespace Autodesk.AutoCAD.Windows

    <Flags()>
    Public Enum DockSides
        None = 0
        Left = &H1000
        Right = &H2000
        Top = &H4000
        Bottom = &H8000
    End Enum

    Public Class PaletteSet
        Inherits System.Windows.Forms.Form

        Private ReadOnly pTabs As New System.Windows.Forms.TabControl With {.Dock = System.Windows.Forms.DockStyle.Fill}
        Private Shared ReadOnly pNativeSetParent As Reflection.MethodInfo = GetType(System.Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("SetParent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)

        Public Sub New(ByVal name As String, ByVal toolId As Guid)
            Text = name
            Controls.Add(pTabs)
        End Sub

        Public Shadows Property Dock As DockSides
        Public Property DockEnabled As DockSides

        Public Function Add(ByVal name As String, ByVal control As System.Windows.Forms.Control) As Integer
            Dim page As New System.Windows.Forms.TabPage(name)
            AddHandler page.HandleCreated, Sub()
                                               control.CreateControl()
                                               pNativeSetParent.Invoke(Nothing, {control.Handle, page.Handle})
                                           End Sub
            AddHandler page.Resize, Sub() control.Bounds = page.ClientRectangle
            pTabs.TabPages.Add(page)
            Return pTabs.TabPages.Count - 1
        End Function

        Public Overloads Sub Activate(ByVal index As Integer)
            pTabs.SelectedIndex = index
        End Sub
    End Class

End Namespace
