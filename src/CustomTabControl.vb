Imports System.ComponentModel

<ToolboxBitmap(GetType(CustomTabControl), "Bitmap.CustomTabControl.bmp") _
 , LicenseProviderAttribute(GetType(Renbeto.LicenseProviderForComponent.LicenseProvider))> _
Public Class CustomTabControl

    Private _license As License = Nothing

    Public Sub New()
        InitializeComponent()

        ' LicenseManager.Validate throws a LicenseException when no valid license is granted,
        ' so construction stops here.
        Me._license = LicenseManager.Validate(GetType(CustomTabControl), Me)

    End Sub

#Region "Dispose"

    Private Sub CustomTabControl_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If Me._license IsNot Nothing Then
            Me._license.Dispose()
            Me._license = Nothing
        End If
    End Sub

#End Region

    Protected Overrides Sub OnControlAdded(ByVal e As System.Windows.Forms.ControlEventArgs)
        ' Every control added gets the Paint handler once, including a page reinserted by PageShow.
        RemoveHandler e.Control.Paint, AddressOf TabPage_Paint
        AddHandler e.Control.Paint, AddressOf TabPage_Paint
        MyBase.OnControlAdded(e)
    End Sub

    ''' <summary>
    ''' A page missing from the hidden list reads as visible, even one never added to this
    ''' control.
    ''' </summary>
    Default Property VisibleTabPage(ByVal page As TabPage) As Boolean
        Get
            '非表示リストになければ表示
            If Me._hidePages.ContainsKey(page) = False Then
                Return True
            End If
            '非表示
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                'ページの表示
                PageShow(page)
            Else
                'ページを非表示にする
                PageHide(page)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps each hidden page to its position in the full page order, with hidden pages counted.
    ''' </summary>
    Private _hidePages As New Dictionary(Of TabPage, Integer)
    Private _BackColor As Color = SystemColors.Control

    ''' <summary>
    ''' コントロールの背景色を取得および設定します。各TabPageのBackColorがTransparentの場合のみ、このプロパティで設定されたカラーが各TabPageの背景色に設定されます。既定値はSystem.Drawing.SystemColors.Controlです。
    ''' </summary>
    <DefaultValue(GetType(Color), "Control")> _
    <Browsable(True)> _
    <Category("カスタム")> _
    <Description("コントロールの背景色を取得および設定します。各TabPageのBackColorがTransparentの場合のみ、このプロパティで設定されたカラーが各TabPageの背景色に設定されます。既定値はSystem.Drawing.SystemColors.Controlです。")> _
    Public Property BackColor() As Color
        Get
            Return Me._BackColor
        End Get
        Set(ByVal value As Color)
            ' Only stored; pages pick up the color on their next paint.
            Me._BackColor = value
        End Set
    End Property

    Private Sub PageShow(ByVal page As TabPage)
        If Me._hidePages.ContainsKey(page) = False Then
            Return
        End If

        'ページを表示する
        Dim position As Integer = Me._hidePages.Item(page)
        Dim index As Integer = position
        Me._hidePages.Remove(page)

        'ページが表示した後、非表示ページのインデックスを１つ前にシフト
        For Each hidePage As TabPage In Me._hidePages.Keys
            ' Converts the full-order position back to a visible index by counting the hidden
            ' pages before it: with B at 1 and C at 2 hidden from A,B,C,D, showing C gives 2
            ' minus 1 = 1, so C returns between A and D.
            If Me._hidePages.Item(hidePage) < position Then
                index -= 1
            End If
        Next

        ' Clamped so Insert never receives a negative index.
        If index < 0 Then index = 0

        Me.TabPages.Insert(index, page)
    End Sub

    Private Sub PageHide(ByVal page As TabPage)
        'すでに非表示の場合は処理を行わない
        If Me._hidePages.ContainsKey(page) = True Then
            Return
        End If

        'ページを保存する。
        Dim hideIndex As Integer
        ' If the page is not in TabPages, hideIndex stays 0.
        For index As Integer = 0 To Me.TabPages.Count - 1
            If Me.TabPages(index).Equals(page) Then hideIndex = index
        Next

        'ページを削除
        Me.TabPages.Remove(page)

        'ページが非表示された後、表示ページのインデックスを１つ後ろにシフト
        For Each hidePage As TabPage In Me._hidePages.Keys.OrderBy(Function(hidden) Me._hidePages.Item(hidden))
            ' Converts the visible index into a full-order position, hidden pages taken in
            ' ascending position: with B (1) already hidden, hiding C at visible index 1 stores
            ' 2, its place in A,B,C,D.
            If Me._hidePages.Item(hidePage) <= hideIndex Then
                hideIndex += 1
            End If
        Next

        '非表示リストに追加
        Me._hidePages.Add(page, hideIndex)

    End Sub

    Private Sub TabPage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Fills only pages whose BackColor is Transparent; other pages paint their own
        ' background.
        If CType(sender, Windows.Forms.TabPage).BackColor = Color.Transparent Then
            Using b As New SolidBrush(Me._BackColor)
                e.Graphics.FillRectangle(b, e.ClipRectangle)
            End Using
        End If
    End Sub

End Class
