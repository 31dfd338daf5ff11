Imports System.Globalization
Imports System.Reflection
Imports System.Diagnostics
Imports ExportIFC_Server


Module ModuloFuncoes
    Public Function VersaoApp() As String
        Dim a = Assembly.GetExecutingAssembly()
        Dim ver As FileVersionInfo = FileVersionInfo.GetVersionInfo(a.Location)
        Dim array As String() = ver.FileVersion.Split("."c)
        VersaoApp = String.Format("{0}.{1}.{2}", array(0), array(1), array(2))
    End Function
    ''' <summary>
    ''' Version must come already encoded as a single number. The caller produces it from the
    ''' server's version string in the same way as the local encoding below, so the two values are
    ''' comparable.
    ''' </summary>
    Public Function HasUpdate(Version As Double) As Boolean
        ' Major and minor are glued together as text, then the build divided by ten is appended.
        ' For "2.1.5" this gives "21" & "0.5" = "210.5" under a dot-decimal culture, and this is
        ' parsed back with the current culture.
        Dim VersaoAtual As String = String.Format("{0}{1}{2}", VersaoApp.Split(".")(0), VersaoApp.Split(".")(1),
                                                  DecimalBuild(VersaoApp.Split(".")(2)))
        Dim ci As CultureInfo = CultureInfo.CurrentCulture
        Dim VersionDec As Double = Double.Parse(Version.ToString(), ci)
        Dim VersaoAtualDec As Double = Double.Parse(VersaoAtual.ToString, ci)
        If VersionDec > VersaoAtualDec Then
            HasUpdate = True
        Else
            HasUpdate = False
        End If
    End Function
    ''' <summary>
    ''' Build is text. "/= 10" converts it to a number, divides it, and stores the result back as
    ''' text, so "5" becomes "0.5" or "0,5" depending on culture. The comma is then replaced by the
    ''' currency separator, and the return converts that text to Double.
    ''' </summary>
    Public Function DecimalBuild(Build As String) As Double
        Dim ci As CultureInfo = CultureInfo.CurrentCulture
        Build /= 10
        DecimalBuild = Build.Replace(",", ci.NumberFormat.CurrencyDecimalSeparator)
    End Function
End Module
