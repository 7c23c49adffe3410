Namespace Global.com.sap.bi.et.common

    Public Class HelperFunctions
        Public Shared Function IIfString(ByVal iCondition As Boolean, ByVal iTrue As String, ByVal iFalse As String) As String
            If iCondition Then Return iTrue
            Return iFalse
        End Function
    End Class

    ''' <summary>Whole-file text reads and writes (UTF-8).</summary>
    Public Class BExFileServices
        Public Shared Sub StringToFileFN(ByVal iFullFilename As String, ByVal iContent As String)
            File.WriteAllText(iFullFilename, iContent)
        End Sub

        Public Shared Function FileToStringFN(ByVal iFullFilename As String) As String
            Return File.ReadAllText(iFullFilename)
        End Function

        ''' <summary>The temp folder, ending with a separator (callers append sub-folders).</summary>
        Public Shared Function GetTempPathFN() As String
            Return Path.GetTempPath()
        End Function

        ''' <summary>The file name of a path, e.g. "C:\a\report.htm" gives "report.htm".</summary>
        Public Shared Function ExtractFile(ByVal iFullFilename As String) As String
            Return iFullFilename.Substring(iFullFilename.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Function
    End Class

    ''' <summary>Settings under HKEY_CURRENT_USER\Software\&lt;application&gt; (e.g. Software\WAD), value name = key.</summary>
    Public Class BExRegistryServices
        Friend Shared Function GetValue(ByVal iApp As String, ByVal iKey As String) As Object
            Using lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\" & iApp)
                If lKey Is Nothing Then Return Nothing
                Return lKey.GetValue(iKey)
            End Using
        End Function

        ''' <summary>The value as a Boolean; missing gives the default.</summary>
        Public Shared Function RegistryGetBool(ByVal iApp As String, ByVal iKey As String, ByVal iDefault As Boolean) As Boolean
            Dim lValue As Object = GetValue(iApp, iKey)
            If lValue Is Nothing Then Return iDefault
            Return CBool(lValue)
        End Function

        ''' <summary>A member name or a number (a number that names no member is handed back as it is);
        ''' missing gives the default.</summary>
        Public Shared Function RegistryGetEnum(ByVal iApp As String, ByVal iKey As String, ByVal iEnumType As Type, ByVal iDefault As Object) As Object
            Dim lValue As Object = GetValue(iApp, iKey)
            If lValue Is Nothing Then Return iDefault
            Return [Enum].Parse(iEnumType, CStr(lValue))
        End Function
    End Class

    ''' <summary>Data shared by the program's parts.</summary>
    Public Class BExGlobal
        Public Shared ApplicationName As String = "WAD"
    End Class

    Public Class BExTextPool
        ''' <summary>No text pool here: the default text with &amp;1, &amp;2, ... replaced by the arguments.</summary>
        Public Shared Function BWTextReport(ByVal iReport As String, ByVal iKey As String, ByVal iDefault As String, ByVal ParamArray iArgs() As String) As String
            Dim lText As String = iDefault
            For lIndex As Integer = iArgs.Length To 1 Step -1
                lText = lText.Replace("&" & lIndex.ToString, iArgs(lIndex - 1))
            Next
            Return lText
        End Function
    End Class

End Namespace
