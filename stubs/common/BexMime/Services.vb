' Stands in for the BI server's MIME repository client: files are read from <system>/MIME/<server path>.
Imports com.sap.bi.et.Communication

Namespace com.sap.bi.et.common.BexMime

    Public Class Services

        ''' <summary>The fetched files, by server path.</summary>
        Public Class BExMimeFileList
            Inherits Dictionary(Of String, BExMimeFile)
        End Class

        ''' <summary>A file of the MIME repository: its server path and content.</summary>
        Public Class BExMimeFile
            Public ReadOnly ServerPath As String
            Public ReadOnly Content As Byte()

            Friend Sub New(ByVal iServerPath As String, ByVal iContent As Byte())
                ServerPath = iServerPath
                Content = iContent
            End Sub

            ''' <summary>Writes the file below iDirectory under its server path, e.g. /sap/bw/a.gif to iDirectory/sap/bw/a.gif.</summary>
            Public Sub DumpImageToFile(ByVal iDirectory As String)
                Dim lFile As String = Path.Combine(iDirectory, ServerPath.TrimStart("/"c))
                Directory.CreateDirectory(Path.GetDirectoryName(lFile))
                File.WriteAllBytes(lFile, Content)
            End Sub
        End Class

        ''' <summary>
        ''' Fetches the files of the server paths (e.g. /sap/bw/a.gif) from the logged-on system's MIME
        ''' folder. A path without a file is left out and reported in eException (the last such error).
        ''' </summary>
        Public Shared Function GetBexMimeFiles(ByVal iPaths As ArrayList, ByRef eException As Exception) As BExMimeFileList
            Dim lFiles As New BExMimeFileList
            If Not CommunicationFactory.Connected Then
                eException = New CommunicationError("Not logged on to a system")
                Return lFiles
            End If
            For Each lPath As String In iPaths
                Dim lFile As String = Repository.Folder("MIME", lPath.TrimStart("/"c))
                If lFiles.ContainsKey(lPath) Then Continue For
                If File.Exists(lFile) Then
                    lFiles.Add(lPath, New BExMimeFile(lPath, File.ReadAllBytes(lFile)))
                Else
                    eException = New FileNotFoundException("MIME file not found: " & lPath, lFile)
                End If
            Next
            Return lFiles
        End Function

    End Class

End Namespace
