' Stand-in for the sevZIP zip component (a Windows DLL) that IUpdate calls: the sevZIP_* functions
' it uses, unzipping with System.IO.Compression. sevZIP_Init is the component's licence check and
' always refuses, as no licence is held here.
Public Module sevZIP

    ''' <summary>
    ''' The licence check of the component: it always refuses.
    ''' </summary>
    Public Function sevZIP_Init(ByVal serial As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The stand-in shows no messages of its own, so the language has nothing to choose.
    ''' </summary>
    Public Sub sevZIP_SetLanguage(ByVal language As Integer)
    End Sub

    ''' <summary>
    ''' Returns 0 when the file is a zip whose entries (those matching fileSpec; empty or "*.*"
    ''' for all) read back whole, else -1.
    ''' </summary>
    Public Function sevZIP_CheckZipFile(ByVal zipFile As String, ByVal fileSpec As String) As Integer
        Try
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipFile)
                Dim done As Integer = 0
                For Each entry As System.IO.Compression.ZipArchiveEntry In archive.Entries
                    done += 1
                    If entry.Name <> "" AndAlso MatchesSpec(entry.Name, fileSpec) Then
                        Using data As System.IO.Stream = entry.Open()
                            data.CopyTo(System.IO.Stream.Null)
                        End Using
                    End If
                Next
            End Using
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Unpacks the entries matching fileSpec into destPath with their folders and returns how many
    ''' files were written, or -1 on an error. zipMode 2 overwrites existing files; other modes
    ''' keep them. The progress in percent goes to the text of the control whose handle is given
    ''' (0 for none). unzipMode and serial are taken as given: the stand-in has one unzip mode,
    ''' and the licence is checked by sevZIP_Init.
    ''' </summary>
    Public Function sevZIP_UnzipEx(ByVal zipFile As String, ByVal destPath As String, ByVal fileSpec As String, ByVal unzipMode As Integer, ByVal serial As String, ByVal zipMode As Integer, ByVal hWnd As Integer) As Integer
        Dim status As Control = If(hWnd = 0, Nothing, Control.FromHandle(New IntPtr(hWnd)))
        Dim count As Integer = 0
        Try
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipFile)
                Dim done As Integer = 0
                For Each entry As System.IO.Compression.ZipArchiveEntry In archive.Entries
                    done += 1
                    If entry.Name <> "" AndAlso MatchesSpec(entry.Name, fileSpec) Then
                        Dim target As String = System.IO.Path.Combine(destPath, entry.FullName)
                        If zipMode = 2 OrElse Not System.IO.File.Exists(target) Then
                            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(target))
                            System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, target, True)
                            count += 1
                            If status IsNot Nothing Then status.Text = CStr(done * 100 \ archive.Entries.Count)
                        End If
                    End If
                Next
            End Using
            Return count
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Private Function MatchesSpec(ByVal name As String, ByVal fileSpec As String) As Boolean
        Return String.IsNullOrEmpty(fileSpec) OrElse fileSpec = "*.*" OrElse name.ToLower() Like fileSpec.ToLower()
    End Function

End Module
