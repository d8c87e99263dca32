''' <summary>
''' Copies earlier user settings forward once, then clears and saves CallUpgrade.
''' </summary>
Public Class SettingsFunctions
    Public Shared Sub Upgrade()
        If My.Settings.CallUpgrade Then
            My.Settings.Upgrade()
            My.Settings.CallUpgrade = False
            My.Settings.Save()
        End If
    End Sub
End Class
