' Resolves the database connection settings by choosing, for each value, among three sources in a
' fixed order. ConnectInterface comes first when its UseConnectSettings flag is set. Next is the
' VB GetSetting registry store under "impression\database" when AlwaysUseCCTSettings is true.
' Otherwise My.Settings is used, with the registry as the fallback for empty values. Setters write
' only to My.Settings and save at once, so a written value is read back only on the My.Settings
' path. ClearSettings empties the My.Settings side, after which the getters resolve from the
' registry again.
Imports Impression.DB

Public Class DatabaseSettings

    ''' <summary>
    ''' Held in memory only and starts False; when set, every getter not served by ConnectInterface
    ''' reads the registry and ignores My.Settings entirely.
    ''' </summary>
    Private _AlwaysUseCCTSettings As Boolean

    Public Property AlwaysUseCCTSettings() As Boolean
        Get
            Return _AlwaysUseCCTSettings
        End Get
        Set(ByVal Value As Boolean)
            _AlwaysUseCCTSettings = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter's string branches only ever return mdb or sql; setting invalid stores the text
    ''' "invalid", which the getter treats as unrecognized and resolves from the registry.
    ''' </summary>
    Public Enum DatabaseModes
        invalid = -1
        mdb = 0
        sql = 1
    End Enum

#Region " properties "

    Public Property DatabaseMode() As DatabaseModes
        Get
            If ConnectInterface.UseConnectSettings Then
                ' The ConnectInterface type is cast numerically, so it must follow this enum's
                ' numbering: -1, 0 and 1 map to invalid, mdb and sql.
                Return CType(ConnectInterface.DatabaseType, DatabaseModes)
            Else
                If AlwaysUseCCTSettings Then
                    ' Any registry text other than "sql" in any letter case, including a missing
                    ' key (default "mdb"), resolves to mdb.
                    Select Case GetSetting("impression", "database", "databaseMode", "mdb").ToLower
                        Case "sql"
                            Return DatabaseModes.sql
                        Case Else
                            Return DatabaseModes.mdb
                    End Select
                Else

                    ' Compared case-insensitively, so "SQL" gives sql; an empty or unrecognized
                    ' value, such as the "" left by ClearSettings, falls through to the registry
                    ' lookup.
                    Select Case My.Settings.DatabaseMode.ToLower
                        Case "sql"
                            Return DatabaseModes.sql
                        Case "mdb"
                            Return DatabaseModes.mdb
                        Case Else
                            Select Case GetSetting("impression", "database", "databaseMode", "mdb").ToLower
                                Case "sql"
                                    Return DatabaseModes.sql
                                Case Else
                                    Return DatabaseModes.mdb
                            End Select
                    End Select
                End If
            End If
        End Get
        Set(ByVal Value As DatabaseModes)
            ' Stored as the enum name, e.g. DatabaseModes.sql is saved as "sql", which the getter
            ' reads back only when neither ConnectInterface nor AlwaysUseCCTSettings applies.
            My.Settings.DatabaseMode = Value.ToString
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' The string properties below all follow the same three-level lookup; the registry default is
    ''' an empty string, so a value unset in every source yields "".
    ''' </summary>
    Public Property SQLDataSource() As String
        Get
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.ConnectorDataSource
            Else
                If AlwaysUseCCTSettings Then
                    Return GetSetting("impression", "database", "SQLDataSource", "")
                Else
                    ' An empty My.Settings value counts as unset, so blanking it through the
                    ' setter still returns the registry value if one exists.
                    If My.Settings.SQLDataSource <> "" Then
                        Return My.Settings.SQLDataSource
                    Else
                        Return GetSetting("impression", "database", "SQLDataSource", "")
                    End If
                End If
            End If
        End Get
        Set(ByVal Value As String)
            ' Saved immediately; the registry copy is never written here.
            My.Settings.SQLDataSource = Value
            My.Settings.Save()
        End Set
    End Property

    Public Property SQLConnectorCatalog() As String
        Get
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.ConnectorCatalog
            Else
                If AlwaysUseCCTSettings Then
                    Return GetSetting("impression", "database", "SQLConnectorCatalog", "")
                Else
                    If My.Settings.SQLConnectorCatalog <> "" Then
                        Return My.Settings.SQLConnectorCatalog
                    Else
                        Return GetSetting("impression", "database", "SQLConnectorCatalog", "")
                    End If
                End If
            End If
        End Get
        Set(ByVal Value As String)
            My.Settings.SQLConnectorCatalog = Value
            My.Settings.Save()
        End Set
    End Property

    Public Property SQLConnectorUserID() As String
        Get
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.ConnectorUsername
            Else
                If AlwaysUseCCTSettings Then
                    Return GetSetting("impression", "database", "SQLConnectorUserID", "")
                Else
                    If My.Settings.SQLConnectorUserID <> "" Then
                        Return My.Settings.SQLConnectorUserID
                    Else
                        Return GetSetting("impression", "database", "SQLConnectorUserID", "")
                    End If
                End If
            End If
        End Get
        Set(ByVal Value As String)
            My.Settings.SQLConnectorUserID = Value
            My.Settings.Save()
        End Set
    End Property

    Public Property SQLConnectorPassword() As String
        Get
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.ConnectorPassword
            Else
                If AlwaysUseCCTSettings Then
                    Return GetSetting("impression", "database", "SQLConnectorPassword", "")
                Else
                    If My.Settings.SQLConnectorPassword <> "" Then
                        Return My.Settings.SQLConnectorPassword
                    Else
                        Return GetSetting("impression", "database", "SQLConnectorPassword", "")
                    End If
                End If
            End If
        End Get
        Set(ByVal Value As String)
            My.Settings.SQLConnectorPassword = Value
            My.Settings.Save()
        End Set
    End Property

    Public Property SQLDataCatalog() As String
        Get
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.ContentCatalog
            Else
                If AlwaysUseCCTSettings Then
                    Return GetSetting("impression", "database", "SQLDataCatalog", "")
                Else
                    If My.Settings.SQLDataCatalog <> "" Then
                        Return My.Settings.SQLDataCatalog
                    Else
                        Return GetSetting("impression", "database", "SQLDataCatalog", "")
                    End If
                End If
            End If
        End Get
        Set(ByVal Value As String)
            My.Settings.SQLDataCatalog = Value
            My.Settings.Save()
        End Set
    End Property

    Public Property MDBFilename() As String
        Get
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.MDBFilename
            Else
                If AlwaysUseCCTSettings Then
                    Return GetSetting("impression", "database", "MDBFilename", "")
                Else
                    If My.Settings.MDBFilename <> "" Then
                        Return My.Settings.MDBFilename
                    Else
                        Return GetSetting("impression", "database", "MDBFilename", "")
                    End If
                End If
            End If
        End Get
        Set(ByVal Value As String)
            My.Settings.MDBFilename = Value
            My.Settings.Save()
        End Set
    End Property

    Public ReadOnly Property CurrentUser() As String
        Get
            ' CurrentUser and CurrentMachine ignore AlwaysUseCCTSettings and My.Settings; only
            ' ConnectInterface overrides the local system information.
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.CurrentUser
            Else
                Return Impression.DB.SystemInformation.CurrentUser
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentMachine() As String
        Get
            If ConnectInterface.UseConnectSettings Then
                Return ConnectInterface.CurrentMachine
            Else
                Return Impression.DB.SystemInformation.MachineName
            End If
        End Get
    End Property

    Public ReadOnly Property HasCCTSQLSettings() As Boolean
        Get
            ' Reads the registry directly, bypassing ConnectInterface and My.Settings, so it
            ' reports only whether a registry SQL data source exists.
            Return GetSetting("impression", "database", "SQLDataSource", "") <> ""
        End Get
    End Property

    Public ReadOnly Property CanValidateConnectorSettings() As Boolean
        Get
            ' Goes through the resolved getters, so each check honours the source precedence;
            ' AndAlso stops at the first empty value. SQLDataCatalog is not part of this check.
            Return SQLDataSource <> "" AndAlso _
                SQLConnectorCatalog <> "" AndAlso _
                SQLConnectorUserID <> "" AndAlso _
                SQLConnectorPassword <> ""
        End Get
    End Property

    ''' <summary>
    ''' Also blanks SQLAuthenticationMode and SQLProvider, which no property here reads. Registry
    ''' values are left untouched, so afterwards the getters return them unless ConnectInterface
    ''' applies.
    ''' </summary>
    Public Sub ClearSettings()
        My.Settings.DatabaseMode = ""
        My.Settings.MDBFilename = ""
        My.Settings.SQLAuthenticationMode = ""
        My.Settings.SQLConnectorCatalog = ""
        My.Settings.SQLConnectorPassword = ""
        My.Settings.SQLConnectorUserID = ""
        My.Settings.SQLDataCatalog = ""
        My.Settings.SQLDataSource = ""
        My.Settings.SQLProvider = ""
        My.Settings.Save()
    End Sub

#End Region

End Class
