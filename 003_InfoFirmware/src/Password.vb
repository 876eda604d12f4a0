''' <summary>
''' Shows a password prompt inside its parent container, placed according to PageAlign, and checks
''' the typed text against a list of accepted passwords. Every constructor seeds that list with a
''' random five-digit code before adding any supplied passwords, while the parameterless one keeps
''' only a fresh code and shows it in the title label. ShowPassword aligns the control, clears the
''' text box and focuses it, and Enter or Escape in the box go to the OK or Cancel handlers. The
''' outcome is stored in Result and, unless CloseOnError is set, also reported through
''' OnConfirmPassword.
''' </summary>
Public Class Password
    Inherits System.Windows.Forms.UserControl

#Region "EVENTS"

    ''' <summary>
    ''' Payload of OnConfirmPassword: Cancel_Click sends Successful False with Cancel True, while
    ''' Ok_Click sends the match result with m_Cancel, which the shown code never sets to True.
    ''' </summary>
    Public Class OnEventPassword
        Inherits EventArgs
        Public Successful As Boolean = False
        Public Cancel As Boolean = False

        Sub New(ByVal _Successful As Boolean, ByVal _Cancel As Boolean)
            Successful = _Successful
            Cancel = _Cancel
        End Sub
    End Class
    Public Event OnConfirmPassword(ByVal Sender As Object, ByVal e As OnEventPassword)

    ''' <summary>
    ''' Moves the control within its parent, with horizontal and vertical placement chosen
    ''' separately from the same ContentAlignment value; side and edge cases keep the matching
    ''' Margin as a gap.
    ''' </summary>
    Private Sub AlignControl(ByVal align As ContentAlignment)
        ' Without a parent there is no size to align against, so the location is left unchanged.
        If Parent Is Nothing Then Exit Sub

        Dim ParentSize As Size = Parent.Size
        Dim PanelSize As Size = Size
        Dim NewPos As Point = Location


        Select Case align
            Case ContentAlignment.BottomCenter, ContentAlignment.TopCenter, ContentAlignment.MiddleCenter
                ' The division yields a Double that is rounded back to Integer, e.g. parent width
                ' 401 and control width 150 give 125.5, which becomes 126.
                NewPos.X = (ParentSize.Width - PanelSize.Width) / 2
            Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
                NewPos.X = Me.Margin.Left
            Case ContentAlignment.BottomRight, ContentAlignment.MiddleRight, ContentAlignment.TopRight
                NewPos.X = ParentSize.Width - PanelSize.Width - Me.Margin.Right
        End Select

        Select Case align
            Case ContentAlignment.BottomCenter, ContentAlignment.BottomLeft, ContentAlignment.BottomRight
                NewPos.Y = ParentSize.Height - PanelSize.Height - Me.Margin.Bottom
            Case ContentAlignment.TopCenter, ContentAlignment.TopLeft, ContentAlignment.TopRight
                NewPos.Y = 0 + Me.Margin.Top
            Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                NewPos.Y = (ParentSize.Height - PanelSize.Height) / 2
        End Select

        Location = NewPos
    End Sub

    Public Sub ShowPassword()
        AlignControl(m_PageAlign)
        TxtPassword.Text = ""
        Me.Show()
        TxtPassword.Focus()
    End Sub

#End Region

#Region "NEW ADD"

    Public Sub New(ByVal Password As IEnumerable(Of String))
        MyBase.New
        Dim IdPswd As String
        ' The list starts with a random code, so it is never empty even when the supplied sequence
        ' is.
        Me.m_password = New List(Of String)(New String() {NewRandomCode()})
        'La chiamata è richiesta da Progettazione Windows Form.
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        For Each IdPswd In Password
            m_password.Add(IdPswd)
        Next
    End Sub

    Public Sub New(ByVal password As String())
        MyBase.New
        Me.m_password = New List(Of String)(New String() {NewRandomCode()})
        'La chiamata è richiesta da Progettazione Windows Form.
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        m_password.AddRange(password)
        Me.Hide()
    End Sub

    Public Sub New()
        MyBase.New
        Me.m_password = New List(Of String)(New String() {NewRandomCode()})
        'La chiamata è richiesta da Progettazione Windows Form.
        InitializeComponent()
        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        m_password.Clear()
        m_password.Add(NewRandomCode())
        Lbltitle.Text = m_password.Item(0)
        m_ShowPasswordRandom = True
        Me.Hide()
    End Sub

    Private Shared Function NewRandomCode() As String
        Dim bytes(3) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        ' Four random bytes form an unsigned value whose remainder by 99998 lies in 0..99997;
        ' adding 1 gives 1..99998, padded to five digits, e.g. remainder 41 becomes "00042".
        Return (1 + CInt(BitConverter.ToUInt32(bytes, 0) Mod 99998UI)).ToString("00000")
    End Function

    Private m_PageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private m_Cancel As Boolean = False
    Private m_CaseSensitivity As Boolean = True
    Private m_CloseOnError As Boolean = False
    Private m_ShowPasswordRandom As Boolean = False

    ''' <summary>
    ''' Reset to False at the start of every OK press, so it reflects only the latest attempt;
    ''' Cancel leaves it unchanged.
    ''' </summary>
    Private m_Result As Boolean = False
    Private m_password As List(Of String)

    Public ReadOnly Property Result() As Boolean
        Get
            Return m_Result
        End Get
    End Property

    Public Property PageAlign() As ContentAlignment
        Get
            Return m_PageAlign
        End Get
        Set(ByVal value As ContentAlignment)
            m_PageAlign = value
            AlignControl(m_PageAlign)
        End Set
    End Property

    Public Property CaseSensitivity() As Boolean
        Get
            Return m_CaseSensitivity
        End Get
        Set(ByVal value As Boolean)
            m_CaseSensitivity = value
        End Set
    End Property

    Public Property CloseOnError() As Boolean
        Get
            Return m_CloseOnError
        End Get
        Set(ByVal value As Boolean)
            m_CloseOnError = value
        End Set
    End Property

    Public Property ShowPasswordRandom() As Boolean
        Get
            Return m_ShowPasswordRandom
        End Get
        Set(ByVal value As Boolean)
            m_ShowPasswordRandom = value
        End Set
    End Property

    ''' <summary>
    ''' Case-sensitive mode needs an exact match in the list, while the other mode lower-cases both
    ''' sides before comparing. A miss either hides the control (CloseOnError) or beeps and turns
    ''' the text red. The event fires only when CloseOnError is False, so with it set the caller
    ''' must read Result.
    ''' </summary>
    Private Sub Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ok.Click
        'only return sucessful
        'check password
        m_Result = False
        If m_CaseSensitivity Then
            If m_password.Contains(TxtPassword.Text) Then
                m_Result = True
                Me.Hide()
            Else
                If m_CloseOnError Then
                    Me.Hide()
                Else
                    Beep()
                    TxtPassword.ForeColor = Color.Red
                    Lbltitle.ForeColor = Color.Red
                End If
            End If
        Else
            'no case sensitivy
            If m_password.Exists(Function(s) s.ToLower() = TxtPassword.Text.ToLower) Then
                m_Result = True
                Me.Hide()
            Else
                If m_CloseOnError Then
                    Me.Hide()
                Else
                    Beep()
                    TxtPassword.ForeColor = Color.Red
                    Lbltitle.ForeColor = Color.Red
                End If
            End If
        End If
        'fire event

        If m_CloseOnError = False Then RaiseEvent OnConfirmPassword(Me, New OnEventPassword(m_Result, m_Cancel))
    End Sub

    ''' <summary>
    ''' Re-runs alignment on every invalidation, so the control follows parent resizes without an
    ''' explicit call.
    ''' </summary>
    Private Sub Password_Invalidated(ByVal sender As Object, ByVal e As System.Windows.Forms.InvalidateEventArgs) Handles Me.Invalidated
        AlignControl(m_PageAlign)
    End Sub

    Private Sub Password_PaddingChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PaddingChanged
        AlignControl(m_PageAlign)
    End Sub

    ''' <summary>
    ''' Clears the typed text so it does not remain in the hidden control.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        TxtPassword.Text = ""
        RaiseEvent OnConfirmPassword(Me, New OnEventPassword(False, True))
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Restores the black text that a failed attempt turned red once the user returns to the box.
    ''' </summary>
    Private Sub TxtPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtPassword.GotFocus
        TxtPassword.ForeColor = Color.Black
        Lbltitle.ForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Calls the click handlers directly, so both keys follow the same checks and event path as the
    ''' buttons.
    ''' </summary>
    Private Sub TxtPassword_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TxtPassword.KeyUp
        If e.KeyCode = Keys.Enter Then
            Ok_Click(Ok, New EventArgs)
        ElseIf e.KeyCode = Keys.Escape Then
            Cancel_Click(Cancel, New EventArgs)
        End If
    End Sub

#End Region

End Class
