''' <summary>
''' Base for the launcher's screens: each instance owns one hidden Panel placed on the main form,
''' and every constructor overload builds it through one shared initialiser. Subclasses fill the
''' panel by overriding InitChildrens and load their values in SetStartParams, both called once
''' during construction. Show and Hide toggle the pane. Dragging the pane with the left mouse button
''' moves the whole form.
''' </summary>
Class ThemePanel
    Private privatePane As Panel
    Private privateForm As Main
    Private privateParent As PanelManager
    Protected Property Pane As Panel ' панель
        Get
            Return privatePane
        End Get
        Private Set(ByVal value As Panel)
            privatePane = value
        End Set
    End Property

    Protected Property Form As Main ' форма 
        Get
            Return privateForm
        End Get
        Private Set(ByVal value As Main)
            privateForm = value
        End Set
    End Property

    Protected Property Parent As PanelManager ' ссылка на панель управления
        Get
            Return privateParent
        End Get
        Private Set(ByVal value As PanelManager)
            privateParent = value
        End Set
    End Property

    Private Const DEFAULT_PANE_WIDTH As Integer = 100
    Private Const DEFAULT_PANE_HEIGHT As Integer = 100

    ''' <summary>
    ''' All four overloads funnel into ThemePaneInit; missing position or size arguments default to
    ''' zero.
    ''' </summary>
    Protected Sub New(ByVal parent As PanelManager, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal w As Integer = 0, Optional ByVal h As Integer = 0)
        ThemePaneInit(parent, New Point(x, y), New Size(w, h))
    End Sub

    Protected Sub New(ByVal parent As PanelManager, ByVal pos As Point, Optional ByVal w As Integer = 0, Optional ByVal h As Integer = 0)
        ThemePaneInit(parent, pos, New Size(w, h))
    End Sub

    Protected Sub New(ByVal parent As PanelManager, ByVal size As Size, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0)
        ThemePaneInit(parent, New Point(x, y), size)
    End Sub


    Protected Sub New(ByVal parent As PanelManager, ByVal pos As Point, ByVal size As Size)
        ThemePaneInit(parent, pos, size)
    End Sub

    Private Sub ThemePaneInit(ByVal manager As PanelManager, ByVal pos As Point, ByVal size As Size)
        ' Parent is set first because Form is read from it, and Pane must exist before
        ' InitChildrens adds controls to it.
        Parent = manager
        Form = Parent.Form
        PaneInit(pos, size)
        ' These overridable calls run from the base constructor, so a subclass's own field
        ' initializers and constructor body have not yet run when its overrides execute.
        InitChildrens()
        SetStartParams()
        ' The pane is added while hidden and appears only when Show is called.
        Form.Controls.Add(Pane)
    End Sub

    Private Sub PaneInit(ByVal Pos As Point, ByVal size As Size)
        Pane = New Panel()
        Pane.AutoScroll = True
        Pane.Visible = False
        Pane.Location = Pos
        AddHandler Pane.MouseUp, AddressOf MouseUp
        AddHandler Pane.MouseDown, AddressOf MouseDown
        AddHandler Pane.MouseMove, AddressOf MouseMove

        ' Example: New(parent) passes 0 for every value, giving Size.Empty and so a 100 by 100
        ' pane.
        If size = Drawing.Size.Empty Then
            Pane.Size = New Size(DEFAULT_PANE_WIDTH, DEFAULT_PANE_HEIGHT)
        Else
            Pane.Size = size
        End If
        Pane.BackColor = Color.Transparent
    End Sub

    Protected Overridable Sub InitChildrens()
        'Инициализатор компонентов
    End Sub

    Protected Overridable Sub SetStartParams()
        'Переопределённый метод вызывается при показе данной панели
        '===========================================================
    End Sub

    Public Overridable Sub Show()
        'Метод отображения
        '=================
        Pane.Show()
    End Sub

    Public Overridable Sub Hide()
        'Перегруз скрывающего метода
        '===========================
        Pane.Hide()
    End Sub

#Region "Передвижение формы"
    ''' <summary>
    ''' Press point in pane coordinates; it is reset to (0, 0) on release.
    ''' </summary>
    Private _CurPos As New Point

    Private Sub MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            _CurPos = e.Location
        End If
    End Sub

    Private Sub MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            _CurPos = New Point
        End If
    End Sub

    Private Sub MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Adds the pointer's offset from the press point to the form location. Pressed at (10, 10)
        ' and moved to (15, 12), the form shifts by (5, 2), which brings the pointer back to (10,
        ' 10) relative to the pane.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            'Высчитываем расстояние и смещаем форму
            Parent.Form.Location += e.Location - _CurPos
        End If
    End Sub
#End Region
End Class
