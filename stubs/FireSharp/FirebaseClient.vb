' Stand-in for the FireSharp client (Firebase realtime databases), which no registry here serves:
' only the members that the licence client calls. The databases behind it hold the licences, and
' like any licence-server stand-in it refuses every read and write: it connects nowhere.
Imports Newtonsoft.Json

Namespace Config
    Public Class FirebaseConfig
        Public Property BasePath As String
    End Class
End Namespace

Namespace Response
    Public Class FirebaseResponse
        Public Property Body As String

        Public Function ResultAs(Of T)() As T
            Return JsonConvert.DeserializeObject(Of T)(Body)
        End Function
    End Class
End Namespace

Public Class FirebaseClient
    Private ReadOnly BasePath As String

    Public Sub New(Config As Config.FirebaseConfig)
        BasePath = Config.BasePath
    End Sub

    Public Function [Get](Path As String) As Response.FirebaseResponse
        Throw Recusa(Path)
    End Function

    Public Function [Set](Of T)(Path As String, Data As T) As Response.FirebaseResponse
        Throw Recusa(Path)
    End Function

    Private Function Recusa(Path As String) As Exception
        Return New UnauthorizedAccessException(String.Format("Permission denied: {0}{1}", BasePath, Path))
    End Function
End Class
