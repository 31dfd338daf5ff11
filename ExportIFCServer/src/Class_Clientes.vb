''' <summary>
''' The client of the users' database (single licences), at the setting BaseSP.
''' </summary>
Public Class Class_ClienteSP
    Public Cliente As New FireSharp.FirebaseClient(New FireSharp.Config.FirebaseConfig With {.BasePath = My.Settings.BaseSP})
End Class

''' <summary>
''' The client of the companies' database (multiple licences), at the setting BaseMP.
''' </summary>
Public Class Class_ClienteMP
    Public Cliente As New FireSharp.FirebaseClient(New FireSharp.Config.FirebaseConfig With {.BasePath = My.Settings.BaseMP})
End Class
