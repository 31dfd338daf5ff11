Imports System.Runtime.InteropServices

''' <summary>
''' The Inventor session that loaded the add-in, set in Activate and cleared in Deactivate.
''' </summary>
Public Module Globals
    Public g_inventorApplication As Inventor.Application

    ''' <summary>
    ''' The add-in's COM identity, the GuidAttribute of StandardAddInServer, as "{...}": Inventor
    ''' knows what an add-in put on its ribbons by this client id.
    ''' </summary>
    Public Function AddInClientID() As String
        Dim Id As GuidAttribute = GetType(Export_IFC.StandardAddInServer).GetCustomAttributes(GetType(GuidAttribute), False)(0)
        Return "{" & Id.Value & "}"
    End Function
End Module
