' Adds a license check at construction, an option to move focus with Enter, and a recorded
' baseline of the Text for spotting later edits. SetOriginalValue records the baseline that
' IsOriginalValueChanged compares against. Enter is handled on two paths: key-down moves focus,
' and the inner text box's key-press swallows the Return character that follows.
Imports System.ComponentModel
Imports Renbeto.BrireTro.CustomInterface

''' <summary>
''' カスタムニューメリックボックス
''' </summary>
<ToolboxBitmap(GetType(CustomNumericUpDown), "Bitmap.CustomNumericUpDown.bmp") _
 , LicenseProviderAttribute(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomNumericUpDown
    Implements IOriginalValueChanged, IEnterToNextControl

    Private _license As License = Nothing

    Public Sub New()
        InitializeComponent()

        ' Throws when no valid license is granted; the license is held until the Disposed handler
        ' releases it and clears the field.
        Me._license = LicenseManager.Validate(GetType(CustomNumericUpDown), Me)

    End Sub

    Private Sub CustomNumericUpDown_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If Me._license IsNot Nothing Then
            Me._license.Dispose()
            Me._license = Nothing
        End If
    End Sub

#Region "変数"
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　初期値：移動しない
    ''' </summary>
    <DefaultValue(False)> _
    <Browsable(True)> _
    <Description("Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない　初期値：移動しない")> _
    <Category("カスタム")> _
    Public Property IsEnterToNextControl() As Boolean Implements IEnterToNextControl.IsEnterToNextControl
        Set(ByVal value As Boolean)
            Me._IsEnterToNextControl = value
        End Set
        Get
            Return Me._IsEnterToNextControl
        End Get
    End Property
    Private _IsEnterToNextControl As Boolean = False

#End Region

#Region "変数"
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' コントロールの元の値が現在の値（Text）から変更されているかを判断する値を取得します。
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property IsOriginalValueChanged() As Boolean Implements IOriginalValueChanged.IsOriginalValueChanged
        Get
            Dim retValue As Boolean = False
            ' Reports False until SetOriginalValue has been called; afterwards any ordinal,
            ' case-sensitive difference between the displayed Text and the baseline counts as a
            ' change.
            If Not Me._OriginalValue Is Nothing Then
                If Me.Text.Equals(Me._OriginalValue) = False Then
                    retValue = True
                End If
            End If

            Return retValue
        End Get
    End Property

    ''' <summary>
    ''' コントロールの元の値を取得します。
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property OriginalValue() As String
        Get
            Return Me._OriginalValue
        End Get
    End Property
    Private _OriginalValue As String = Nothing

#End Region

#Region "メソッド"

    ''' <summary>
    ''' コントロールの元の値にするために、現在の値（Text）を設定します。
    ''' </summary>
    Public Sub SetOriginalValue() Implements IOriginalValueChanged.SetOriginalValue
        Me._OriginalValue = Me.Text
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        'Enterで次のコントロールへ移動
        If e.KeyCode = Keys.Enter AndAlso _IsEnterToNextControl = True Then
            ' Shift+Enter moves backward through the form's tab order, any other Enter forward,
            ' wrapping at the ends. A handled Enter is not passed to the base handler here, while
            ' every other key is.
            Dim forward As Boolean = Not (e.Modifiers = Keys.Shift)
            Me.FindForm.SelectNextControl(Me, forward, True, True, True)
            e.Handled = True
        Else
            MyBase.OnKeyDown(e)
        End If

    End Sub

    Protected Overrides Sub OnTextBoxKeyPress(ByVal source As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        'Enterキーが押された時に音が鳴るのを回避するために破棄する。
        If _IsEnterToNextControl = True AndAlso e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            e.Handled = True
        Else
            MyBase.OnTextBoxKeyPress(source, e)
        End If

    End Sub


#End Region

End Class
