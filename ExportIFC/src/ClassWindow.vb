' Builds a centred, non-resizable WPF window that sizes itself to its content and shows the app
' version and the active document's name in its title.
Imports System.Windows

Public Class ClassWindow
    Public Win As Window

    Public Sub New()

        ' The title reads ActiveDocument, so an Inventor document must already be open when this
        ' constructor runs.
        Win = New Window() With {
                .Title = $"Export IFC - Version: {ModuloFuncoes.VersaoApp()} - [{g_inventorApplication.ActiveDocument.DisplayName}]",
                .WindowStartupLocation = WindowStartupLocation.CenterScreen,
                .SizeToContent = SizeToContent.WidthAndHeight,
                .ResizeMode = ResizeMode.NoResize
            }

    End Sub
End Class
