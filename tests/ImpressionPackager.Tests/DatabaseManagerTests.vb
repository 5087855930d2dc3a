Imports System.Reflection
Imports ImpressionPackager

''' <summary>
''' The database part of the main window, with the project opened from the saved preference.
''' </summary>
Public Class DatabaseManagerTests

    <Fact>
    Public Sub UsingTheDefaultSettingsWithNoDefaultDatabaseDropsTheOpenedOne()
        Dim settings As New DatabaseSettings
        Using project As New TestProject(), dbm As New DatabaseManager
            settings.MDBFilename = project.Db.Filename
            Try
                dbm.LoadDatabase()
                Assert.NotNull(dbm.ContentDatabase)

                ' The "Use CCT settings" link; the registry names no default database.
                GetType(DatabaseManager).GetMethod("UseCCTSettings_LinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dbm, {Nothing, Nothing})

                Assert.Null(dbm.ContentDatabase)
            Finally
                settings.ClearSettings()
            End Try
        End Using
    End Sub

End Class
