Public Class ApkValidationResult
    Public Property IsValid As Boolean
    Public Property Message As String
End Class

Public Class ApkValidator
    Public Shared Function ValidateApk(ByVal apkPath As String) As ApkValidationResult
        If Not File.Exists(apkPath) Then
            Return New ApkValidationResult With {.IsValid = False, .Message = "APK file not found."}
        End If
        Try
            Using archive As ZipArchive = ZipFile.OpenRead(apkPath)
                If archive.GetEntry("AndroidManifest.xml") Is Nothing Then
                    Return New ApkValidationResult With {.IsValid = False, .Message = "AndroidManifest.xml not found in APK."}
                End If
            End Using
        Catch
            Return New ApkValidationResult With {.IsValid = False, .Message = "File is not a valid APK (ZIP) archive."}
        End Try
        Return New ApkValidationResult With {.IsValid = True, .Message = "OK"}
    End Function
End Class
