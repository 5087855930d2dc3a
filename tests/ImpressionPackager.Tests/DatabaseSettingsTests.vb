Imports ImpressionPackager

''' <summary>
''' The settings come from the user's saved preferences, falling back to the shared registry values
''' (GetSetting "impression"/"database"); AlwaysUseCCTSettings reads the registry only. Each test
''' writes its registry values and deletes them again.
''' </summary>
Public Class DatabaseSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so this object, the constructor and
    ''' Dispose run once around every test.
    ''' </summary>
    Private ReadOnly settings As New DatabaseSettings

    Public Sub New()
        ' Each test starts with no saved preference, so every value it reads comes from what it
        ' writes itself.
        settings.ClearSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        settings.ClearSettings()
        Try
            ' Dispose also removes the registry section. DeleteSetting throws ArgumentException
            ' when the section does not exist, as after a test that wrote no registry value.
            DeleteSetting("impression", "database")
        Catch ex As ArgumentException
            ' nothing was written
        End Try
    End Sub

    <Fact>
    Public Sub ASavedPreferenceWinsUnlessTheRegistryIsForced()
        SaveSetting("impression", "database", "MDBFilename", "/shared/course.mdb")
        settings.MDBFilename = "/mine/course.mdb"

        Assert.Equal("/mine/course.mdb", settings.MDBFilename)
        settings.AlwaysUseCCTSettings = True
        ' When forced, the getter ignores the saved preference. Once ClearSettings drops the
        ' preference, the registry value shows through without forcing too.
        Assert.Equal("/shared/course.mdb", settings.MDBFilename)
        settings.AlwaysUseCCTSettings = False
        settings.ClearSettings()
        Assert.Equal("/shared/course.mdb", settings.MDBFilename)
    End Sub

    <Fact>
    Public Sub TheDatabaseModeFallsBackToTheRegistryAndThenToMdb()
        settings.DatabaseMode = DatabaseSettings.DatabaseModes.sql
        Assert.Equal(DatabaseSettings.DatabaseModes.sql, settings.DatabaseMode)

        settings.DatabaseMode = DatabaseSettings.DatabaseModes.invalid
        ' The invalid mode reads as unset. With no registry value it falls back to mdb, and once
        ' the registry holds "SQL" the same getter reads sql.
        Assert.Equal(DatabaseSettings.DatabaseModes.mdb, settings.DatabaseMode)
        SaveSetting("impression", "database", "databaseMode", "SQL")
        Assert.Equal(DatabaseSettings.DatabaseModes.sql, settings.DatabaseMode)
    End Sub

    <Fact>
    Public Sub TheConnectorCanBeValidatedOnlyWithAllFourValues()
        settings.SQLDataSource = "127.0.0.1"
        settings.SQLConnectorCatalog = "connector"
        settings.SQLConnectorUserID = "impression"
        Assert.False(settings.CanValidateConnectorSettings)

        ' The fourth value comes from the registry alone, so the check is expected to join the
        ' saved preferences and the registry.
        SaveSetting("impression", "database", "SQLConnectorPassword", "secret")
        Assert.True(settings.CanValidateConnectorSettings)
    End Sub

End Class
