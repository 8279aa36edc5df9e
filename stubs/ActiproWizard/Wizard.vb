' Stand-in for the third-party wizard control (namespace ActiproSoftware.Wizard) that the
' installer's RSInstall form is built on; the real one is not served by NuGet. Written from
' RSInstall's own calls, with just the members it uses: a page area, a caption band for interior
' pages, and Back, Next, Finish, Cancel and Help buttons.
Namespace ActiproSoftware.Wizard

    ''' <summary>Default lets the wizard decide; True and False force the button.</summary>
    Public Enum WizardButtonEnabledDefault
        [Default]
        [True]
        [False]
    End Enum

    Public Class WizardPageCancelEventArgs
        Inherits CancelEventArgs
    End Class

    ''' <summary>Names the look; this stand-in has only the one.</summary>
    Public Class WindowsClassicWizardRenderer
    End Class

    Public Class WizardPage
        Inherits Panel

        Public Event BackButtonClick(ByVal sender As Object, ByVal e As WizardPageCancelEventArgs)
        Public Event NextButtonClick(ByVal sender As Object, ByVal e As WizardPageCancelEventArgs)

        Public Property PageCaption As String = ""
        Public Property PageDescription As String = ""
        Public Property PageTitleBarText As String = ""
        Public Property IsInteriorPage As Boolean = True

        ' Back, Next, Cancel, Help.
        Private ReadOnly States(3) As WizardButtonEnabledDefault

        Public Property BackButtonEnabled As WizardButtonEnabledDefault
            Get
                Return States(0)
            End Get
            Set(ByVal value As WizardButtonEnabledDefault)
                SetState(0, value)
            End Set
        End Property

        Public Property NextButtonEnabled As WizardButtonEnabledDefault
            Get
                Return States(1)
            End Get
            Set(ByVal value As WizardButtonEnabledDefault)
                SetState(1, value)
            End Set
        End Property

        Public Property CancelButtonEnabled As WizardButtonEnabledDefault
            Get
                Return States(2)
            End Get
            Set(ByVal value As WizardButtonEnabledDefault)
                SetState(2, value)
            End Set
        End Property

        Public Property HelpButtonEnabled As WizardButtonEnabledDefault
            Get
                Return States(3)
            End Get
            Set(ByVal value As WizardButtonEnabledDefault)
                SetState(3, value)
            End Set
        End Property

        ' A change on the page that is showing applies at once.
        Private Sub SetState(ByVal i As Integer, ByVal value As WizardButtonEnabledDefault)
            States(i) = value
            If TypeOf Parent Is Wizard Then CType(Parent, Wizard).UpdateButtons()
        End Sub

        Friend Function IsEnabled(ByVal i As Integer, ByVal byDefault As Boolean) As Boolean
            Return If(States(i) = WizardButtonEnabledDefault.Default, byDefault, States(i) = WizardButtonEnabledDefault.True)
        End Function

        Friend Sub RaiseButtonClick(ByVal forward As Boolean, ByVal e As WizardPageCancelEventArgs)
            If forward Then RaiseEvent NextButtonClick(Me, e) Else RaiseEvent BackButtonClick(Me, e)
        End Sub
    End Class

    Public Class WizardWelcomePage
        Inherits WizardPage

        Public Property WatermarkImage As Image
        Public Property WatermarkImageLocation As Point

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If WatermarkImage IsNot Nothing Then e.Graphics.DrawImage(WatermarkImage, WatermarkImageLocation)
        End Sub
    End Class

    Public Class Wizard
        Inherits Control
        Implements ISupportInitialize

        Public Event CancelButtonClick As EventHandler
        Public Event FinishButtonClick As EventHandler

        Public ReadOnly Property Pages As New List(Of WizardPage)
        ''' <summary>
        ''' Renderer is stored but never read, so setting it changes nothing in this stub. In the
        ''' real control the renderer is what draws the wizard.
        ''' </summary>
        Public Property Renderer As WindowsClassicWizardRenderer

        Private Selected As WizardPage
        Private ReadOnly Header As New Panel With {.Dock = DockStyle.Top, .Height = 60, .BackColor = SystemColors.Window}
        Private ReadOnly Caption As New Label With {.Location = New Point(16, 10), .AutoSize = True, .Font = New Font(DefaultFont, FontStyle.Bold)}
        Private ReadOnly Description As New Label With {.Location = New Point(32, 30), .AutoSize = True}
        Private ReadOnly Bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 39, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(4, 6, 4, 0)}
        Private ReadOnly CancelButton As Button = AddButton("Cancel", "Cancel")
        Private ReadOnly FinishButton As Button = AddButton("Finish", "&Finish")
        Private ReadOnly NextButton As Button = AddButton("Next", "&Next >")
        Private ReadOnly BackButton As Button = AddButton("Back", "< &Back")
        Private ReadOnly HelpButton As Button = AddButton("Help", "&Help")

        Public Sub New()
            Header.Controls.AddRange(New Control() {Caption, Description})
            Controls.AddRange(New Control() {Header, Bar})
            AddHandler BackButton.Click, Sub() Advance(False)
            AddHandler NextButton.Click, Sub() Advance(True)
            AddHandler FinishButton.Click, Sub() RaiseEvent FinishButtonClick(Me, EventArgs.Empty)
            AddHandler CancelButton.Click, Sub() RaiseEvent CancelButtonClick(Me, EventArgs.Empty)
        End Sub

        Private Function AddButton(ByVal name As String, ByVal text As String) As Button
            Dim Item As New Button With {.Name = name, .Text = text, .Width = 75}
            Bar.Controls.Add(Item)
            Return Item
        End Function

        Public Property BackButtonBackColor As Color
            Get
                Return BackButton.BackColor
            End Get
            Set(ByVal value As Color)
                BackButton.BackColor = value
            End Set
        End Property

        Public Property NextButtonBackColor As Color
            Get
                Return NextButton.BackColor
            End Get
            Set(ByVal value As Color)
                NextButton.BackColor = value
            End Set
        End Property

        Public Property FinishButtonBackColor As Color
            Get
                Return FinishButton.BackColor
            End Get
            Set(ByVal value As Color)
                FinishButton.BackColor = value
            End Set
        End Property

        Public Property CancelButtonBackColor As Color
            Get
                Return CancelButton.BackColor
            End Get
            Set(ByVal value As Color)
                CancelButton.BackColor = value
            End Set
        End Property

        Public Property HelpButtonBackColor As Color
            Get
                Return HelpButton.BackColor
            End Get
            Set(ByVal value As Color)
                HelpButton.BackColor = value
            End Set
        End Property

        ''' <summary>Shows the page: a welcome page over the whole area, an interior page under the caption band.</summary>
        Public Property SelectedPage As WizardPage
            Get
                Return Selected
            End Get
            Set(ByVal value As WizardPage)
                If Selected IsNot Nothing AndAlso Selected IsNot value Then Selected.Visible = False
                Selected = value
                If Not Controls.Contains(value) Then Controls.Add(value)
                Caption.Text = value.PageCaption
                Description.Text = value.PageDescription
                Header.Visible = value.IsInteriorPage
                Place()
                value.Visible = True
                value.BringToFront()
                UpdateButtons()
            End Set
        End Property

        Private Sub Place()
            If Selected Is Nothing Then Return
            Dim Margin As Integer = If(Selected.IsInteriorPage, 16, 0)
            Dim Top As Integer = If(Selected.IsInteriorPage, Header.Height + Margin, 0)
            Selected.Dock = DockStyle.None
            Selected.SetBounds(Margin, Top, Width - 2 * Margin, Height - Bar.Height - Top - Margin)
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            Place()
        End Sub

        ''' <summary>Back and Next follow Pages unless the page's handler sets e.Cancel; Finish is for the last page.</summary>
        Friend Sub UpdateButtons()
            If Selected Is Nothing Then Return
            Dim i As Integer = Pages.IndexOf(Selected)
            BackButton.Enabled = Selected.IsEnabled(0, i > 0)
            NextButton.Enabled = Selected.IsEnabled(1, i < Pages.Count - 1)
            CancelButton.Enabled = Selected.IsEnabled(2, True)
            HelpButton.Enabled = Selected.IsEnabled(3, True)
            FinishButton.Enabled = (i = Pages.Count - 1)
        End Sub

        Private Sub Advance(ByVal forward As Boolean)
            Dim Page As WizardPage = Selected
            Dim e As New WizardPageCancelEventArgs
            Page.RaiseButtonClick(forward, e)
            Dim i As Integer = Pages.IndexOf(Page) + If(forward, 1, -1)
            If Not e.Cancel AndAlso i >= 0 AndAlso i < Pages.Count Then SelectedPage = Pages(i)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>The first page shows once the designer has filled Pages.</summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If Selected Is Nothing AndAlso Pages.Count > 0 Then SelectedPage = Pages(0)
        End Sub
    End Class

End Namespace
