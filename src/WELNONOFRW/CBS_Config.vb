Namespace Global.WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        ''' <summary>The connection string: the setting WELNONO_CNSTR, else the local server.</summary>
        Public Function GetCnStr() As String
            Dim strConn As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
            If String.IsNullOrEmpty(strConn) Then strConn = "Server=localhost;Database=WELNONO;User ID=welnono;Password=welnono"
            Return strConn
        End Function
    End Class
End Namespace
