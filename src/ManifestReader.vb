Public Class ManifestInfo
    Public Property MainActivity As String
End Class

Public Class ManifestReader
    Private Shared ReadOnly AndroidNs As XNamespace = "http://schemas.android.com/apk/res/android"

    ' Reads the plain-text AndroidManifest.xml that apktool decoded.
    Public Shared Function Parse(ByVal manifestPath As String) As ManifestInfo
        Dim info As New ManifestInfo()
        Dim launcher = XDocument.Load(manifestPath).Descendants().FirstOrDefault(
            Function(e) (e.Name = "activity" OrElse e.Name = "activity-alias") AndAlso IsLauncher(e))
        If launcher IsNot Nothing Then
            info.MainActivity = CStr(launcher.Attribute(AndroidNs + If(launcher.Name = "activity", "name", "targetActivity")))
        End If
        Return info
    End Function

    Private Shared Function IsLauncher(ByVal activity As XElement) As Boolean
        For Each filter As XElement In activity.Elements("intent-filter")
            Dim actions = filter.Elements("action").Select(Function(a) CStr(a.Attribute(AndroidNs + "name")))
            Dim categories = filter.Elements("category").Select(Function(c) CStr(c.Attribute(AndroidNs + "name")))
            If actions.Contains("android.intent.action.MAIN") AndAlso categories.Contains("android.intent.category.LAUNCHER") Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
