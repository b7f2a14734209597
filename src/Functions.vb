Imports System.IO

' Helpers that Main calls: start-up, trial state, settings, and the string and file work of the
' conversion.
Module Functions

    ' The program holds no licence or registration, so it always runs as the trial.
    Public ReadOnly IS_TRIAL_VERSION As Boolean = True

    Sub INIT_OBRILIN()
        On Error Resume Next
        Main.Text = My.Application.Info.Title
        Main.lblTITLE.Text = My.Application.Info.Title
        Main.lblShortDesc.Text = My.Application.Info.Description
    End Sub

    Sub OPEN_ORDERING_URL()
        On Error Resume Next
        Process.Start(Main.lblURL.Text)
    End Sub

    ' Per-user settings, kept under HKEY_CURRENT_USER.
    Function RegLoad(ByVal sKey As String, ByVal sDefault As String) As String
        On Error Resume Next
        RegLoad = sDefault
        RegLoad = GetSetting(My.Application.Info.Title, "Settings", sKey, sDefault)
    End Function

    Sub RegSave(ByVal sKey As String, ByVal sValue As String)
        On Error Resume Next
        SaveSetting(My.Application.Info.Title, "Settings", sKey, sValue)
    End Sub

    ' The name after the last folder separator, "\" or "/".
    Function Filename_Only(ByVal sPath As String) As String
        Filename_Only = Mid(sPath, InStrRev(Replace(sPath, "/", "\"), "\") + 1)
    End Function

    ' Part n of s, counted from 1; "" when there is no such part.
    Function Get_Part(ByVal s As String, ByVal sSep As String, ByVal n As Integer) As String
        Dim sParts() As String = Split(s, sSep)
        If n < 1 Or n > sParts.Length Then
            Return ""
        End If
        Return sParts(n - 1)
    End Function

    Function ReplaceAnyCase(ByVal s As String, ByVal sFind As String, ByVal sReplacement As String) As String
        ReplaceAnyCase = Replace(s, sFind, sReplacement, 1, -1, CompareMethod.Text)
    End Function

    ' The extension without its dot; "" when the name has none.
    Function GetFileExtension(ByVal sName As String) As String
        Dim p As Integer = InStrRev(sName, ".")
        If p = 0 Then
            Return ""
        End If
        Return Mid(sName, p + 1)
    End Function

    Sub MakeADir(ByVal sPath As String)
        On Error Resume Next
        Directory.CreateDirectory(sPath)
    End Sub

    Sub KillAFile(ByVal sPath As String)
        On Error Resume Next
        File.Delete(sPath)
    End Sub

End Module
