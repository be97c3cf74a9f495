Namespace CustomInterface
''' <summary>
''' Enterキーで次のコントロールへ移動するコントロールのインターフェースです。
''' </summary>
Public Interface IEnterToNextControl
    ''' <summary>
    ''' Enterキーで次のコントロールへ移動するかを示す値を取得または設定します。True：移動する False：移動しない
    ''' </summary>
    Property IsEnterToNextControl() As Boolean
End Interface
End Namespace
