''' <summary>
''' Shows the progress and outcome of validating either a connector database or a content database
''' in two labels: a colored header and an accumulating details text. ValidateConnector and
''' ValidateContent first clear the labels, store the database in a WithEvents field and show a
''' "Validating" header, then call Validate(True). While that runs, the stage begin and complete
''' handlers append one line per stage to the details, and on a cancelled or failed stage they set
''' the header. The validate methods then set the success or no-database header themselves and
''' return the result.
''' </summary>
Public Class DatabaseValidator

    ''' <summary>
    ''' Default header colors for the in-progress, success and error states; the validate methods
    ''' and stage handlers read these fields, while SetText takes its color as an argument.
    ''' </summary>
    Private _colorInfo As Color = Color.FromArgb(0, 51, 153)
    Private _colorSuccess As Color = Color.FromArgb(0, 110, 18)
    Private _colorError As Color = Color.FromArgb(133, 0, 11)

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' set some colors
        Me.BackColor = SystemColors.Window

        ' Transparent label backgrounds let the control's window-colored background show through.
        lblValidateHeader.BackColor = Color.Transparent
        lblValidateDetails.BackColor = Color.Transparent

    End Sub

#Region " properties "

    Public Property TextHeaderColor() As Color
        Get
            Return lblValidateHeader.ForeColor
        End Get
        Set(ByVal Value As Color)
            lblValidateHeader.ForeColor = Value
        End Set
    End Property
    Public Property TextHeader() As String
        Get
            Return lblValidateHeader.Text
        End Get
        Set(ByVal Value As String)
            lblValidateHeader.Text = Value
        End Set
    End Property
    Public Property TextDetails() As String
        Get
            Return lblValidateDetails.Text
        End Get
        Set(ByVal Value As String)
            lblValidateDetails.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' Empties both labels but leaves the header color unchanged.
    ''' </summary>
    Public Sub ClearDisplay()
        lblValidateHeader.Text = ""
        lblValidateDetails.Text = ""
    End Sub
    Public Sub SetText(ByVal headerColor As Color, ByVal headerText As String, ByVal detailsText As String)
        TextHeaderColor = headerColor
        TextHeader = headerText
        TextDetails = detailsText
    End Sub
    Public Property ColorInformation() As Color
        Get
            Return _colorInfo
        End Get
        Set(ByVal Value As Color)
            _colorInfo = Value
        End Set
    End Property
    Public Property ColorSuccess() As Color
        Get
            Return _colorSuccess
        End Get
        Set(ByVal Value As Color)
            _colorSuccess = Value
        End Set
    End Property
    Public Property ColorError() As Color
        Get
            Return _colorError
        End Get
        Set(ByVal Value As Color)
            _colorError = Value
        End Set
    End Property
#End Region

#Region " connector "

    Private WithEvents _connectorDB As Impression.DB.SQLConnectorDatabase
    Public ReadOnly Property ConnectorDB() As Impression.DB.SQLConnectorDatabase
        Get
            Return _connectorDB
        End Get
    End Property
    ''' <summary>
    ''' Setting the WithEvents field to Nothing also detaches the stage handlers from the previous
    ''' connector.
    ''' </summary>
    Public Sub ClearConnectorDB(Optional ByVal clearDisplay As Boolean = True)
        _connectorDB = Nothing
        If clearDisplay Then Me.ClearDisplay()
    End Sub
    Public Function ValidateConnector(ByVal connector As Impression.DB.SQLConnectorDatabase) As Boolean

        ClearDisplay()
        ' Assigned before Validate so the WithEvents handlers are attached to this connector and
        ' receive its stage events; a Nothing argument leaves both labels blank and returns False.
        _connectorDB = connector
        Dim passed As Boolean

        If connector Is Nothing Then
            passed = False
        Else

            ' validate the database here.
            lblValidateHeader.Text = "Validating connector"
            lblValidateHeader.ForeColor = _colorInfo
            lblValidateDetails.Text = ""
            ' Lets the form repaint the "Validating" header before Validate runs on this same
            ' thread.
            Application.DoEvents()

            ' On failure this method writes no text itself; any failure or cancel message comes
            ' from OnValidationStageComplete.
            If Not connector.Validate(True) Then
                passed = False
            Else
                ' A valid connector still fails when the current user can reach no content
                ' database; GetContentDatabases then distinguishes "none defined" from "none
                ' accessible".
                If connector.GetAccessibleContentDatabases().Count = 0 Then
                    If connector.GetContentDatabases.Count = 0 Then
                        lblValidateHeader.Text = "No content databases"
                        lblValidateHeader.ForeColor = _colorError
                        lblValidateDetails.Text = String.Format("The connector database is valid, but there are no defined content databases.{1}{1}Contact your administrator.", connector.CurrentUser, vbLf)
                        passed = False
                    Else
                        lblValidateHeader.Text = "No accessible databases"
                        lblValidateHeader.ForeColor = _colorError
                        lblValidateDetails.Text = String.Format("The connector database is valid, but there are no accessible content databases for user '{0}'.{1}{1}Contact your administrator.", connector.CurrentUser, vbLf)
                        passed = False
                    End If
                Else
                    ' Details are not reset on success, so the per-stage lines appended during
                    ' Validate stay visible under the success header.
                    lblValidateHeader.Text = "Validation successful"
                    lblValidateHeader.ForeColor = _colorSuccess
                    passed = True
                End If
            End If

        End If

        Return passed
    End Function

#End Region

#Region " content database "

    Private WithEvents _contentDB As Impression.DB.ContentDatabase
    Public ReadOnly Property ContentDB() As Impression.DB.ContentDatabase
        Get
            Return _contentDB
        End Get
    End Property
    Public Sub ClearContentDB(Optional ByVal clearDisplay As Boolean = True)
        _contentDB = Nothing
        If clearDisplay Then Me.ClearDisplay()
    End Sub
    Public Function ValidateContent(ByVal content As Impression.DB.ContentDatabase) As Boolean

        ClearDisplay()
        ' Set before Validate for the same reason as in ValidateConnector: the stage handlers must
        ' be hooked to this database.
        _contentDB = content
        Dim passed As Boolean

        If content Is Nothing Then
            passed = False
        Else

            ' validate the database here.
            lblValidateHeader.Text = "Validating database"
            lblValidateHeader.ForeColor = _colorInfo
            lblValidateDetails.Text = ""
            Application.DoEvents()

            If Not content.Validate(True) Then
                passed = False
            Else
                lblValidateHeader.Text = "Validation successful"
                lblValidateHeader.ForeColor = _colorSuccess
                passed = True
            End If

        End If

        Return passed
    End Function

#End Region

#Region " events "

    ''' <summary>
    ''' Appends the description without a line break and the complete handler finishes the line, so
    ''' a stage described as D shows as "D...complete.".
    ''' </summary>
    Private Sub OnValidationStageBegin(ByVal sender As Object, ByVal e As Impression.DB.ValidationStageBeginEventArgs) Handles _connectorDB.ValidationStageBegin, _contentDB.ValidationStageBegin
        ' show message on form
        lblValidateDetails.Text &= e.Description
        ' Repaints between stages while validation blocks the UI thread.
        Application.DoEvents()
    End Sub
    Private Sub OnValidationStageComplete(ByVal sender As Object, ByVal e As Impression.DB.ValidationStageCompleteEventArgs) Handles _connectorDB.ValidationStageComplete, _contentDB.ValidationStageComplete
        If e.Success Then
            lblValidateDetails.Text &= "...complete." & vbLf
        Else
            ' Both cancellation and failure add a blank line and a closing message; for a failure,
            ' that message is the exception's Message or a placeholder when no exception was
            ' supplied.
            If e.Cancelled Then
                lblValidateDetails.Text &= "...cancelled." & vbLf & vbLf & "Validation cancelled by user."
                lblValidateHeader.Text = "Validation cancelled"
                lblValidateHeader.ForeColor = _colorError
            Else
                lblValidateDetails.Text &= "...failed." & vbLf & vbLf
                If e.Exception Is Nothing Then
                    lblValidateDetails.Text &= "[no exception information available]"
                Else
                    lblValidateDetails.Text &= e.Exception.Message
                End If
                lblValidateHeader.Text = "Validation failed"
                lblValidateHeader.ForeColor = _colorError
            End If
        End If
    End Sub

#End Region

End Class
