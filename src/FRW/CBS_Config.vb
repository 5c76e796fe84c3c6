Namespace Global.WELNONOFRW.FRW.CBS_Config
    ''' <summary>
    ''' Configuration of the framework. The connection string comes from the setting
    ''' WELNONO_CNSTR (an environment variable) and defaults to a SQLite file in the working folder.
    ''' </summary>
    Public Class CBS_Config
        Public Const CnStrSetting As String = "WELNONO_CNSTR"

        Public Shared Function GetCnStr() As String
            Dim strCn As String = Environment.GetEnvironmentVariable(CnStrSetting)
            If String.IsNullOrEmpty(strCn) Then strCn = "Data Source=welnono.db"
            Return strCn
        End Function
    End Class
End Namespace
