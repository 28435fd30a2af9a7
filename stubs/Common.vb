' Stand-in for the host's common services: trace and assert output, the message tool name and
' the registry settings. Log lines go to standard error and never throw.
Namespace com.sap.bi.et.common

    Public Class Log
        Public Class Trace
            Public Shared Sub Exception(ByVal iException As System.Exception, ByVal iText As String)
                Write("Trace.Exception", iText, iException.GetBaseException().Message)
            End Sub

            Public Shared Sub Fail(ByVal iText As String, ByVal iDetail As String)
                Write("Trace.Fail", iText, iDetail)
            End Sub
        End Class

        Public Class Debug
            Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iText As String, ByVal iDetail As String)
                If Not iCondition Then Write("Debug.Assert", iText, iDetail)
            End Sub

            Public Shared Sub Fail(ByVal iText As String, ByVal iDetail As String)
                Write("Debug.Fail", iText, iDetail)
            End Sub
        End Class

        Private Shared Sub Write(ByVal iKind As String, ByVal iText As String, ByVal iDetail As String)
            Console.Error.WriteLine("[" & BExMsg.BExAssertMessagePopup.ToolName & "] " & iKind & ": " & (iText & " " & iDetail).Replace(vbLf, " "))
        End Sub
    End Class

    Namespace BExMsg
        Public Class BExAssertMessagePopup
            Public Shared Property ToolName As String = String.Empty

            Public Shared Sub ChangeToolName(ByVal iToolName As String)
                ToolName = iToolName
            End Sub
        End Class
    End Namespace

    Namespace appl
        Public Class BExRegistryServices
            ' Reads HKEY_CURRENT_USER\Software\com.sap.bi.et.common\<section>, value <key>.
            Public Shared Function RegistryGetBool(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As Boolean) As Boolean
                Dim lValue As Object = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\com.sap.bi.et.common\" & iSection, iKey, Nothing)
                If lValue Is Nothing Then Return iDefault
                Return CBool(lValue)
            End Function
        End Class
    End Namespace

End Namespace
