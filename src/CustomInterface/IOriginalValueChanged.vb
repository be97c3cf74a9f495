Namespace CustomInterface
''' <summary>
''' 元の値を保持し、現在の値から変更されているかを判断するコントロールのインターフェースです。
''' </summary>
Public Interface IOriginalValueChanged
    ''' <summary>
    ''' コントロールの元の値が現在の値（Text）から変更されているかを判断する値を取得します。
    ''' </summary>
    ReadOnly Property IsOriginalValueChanged() As Boolean

    ''' <summary>
    ''' コントロールの元の値にするために、現在の値（Text）を設定します。
    ''' </summary>
    Sub SetOriginalValue()
End Interface
End Namespace
