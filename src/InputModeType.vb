''' <summary>
''' ユーザーがコントロールに入力または貼り付けできる文字の種類です。
''' Custom、Han、Zen以外はTextAttributeの正規表現で入力を制御します。
''' </summary>
Public Enum InputModeType
    ''' <summary>RegexTextプロパティの正規表現</summary>
    Custom
    ''' <summary>半角文字のみ</summary>
    Han
    ''' <summary>全角文字のみ</summary>
    Zen
    ''' <summary>半角数字</summary>
    <Attributes.Text("[0-9]")> HanNumeric
    ''' <summary>半角カナ</summary>
    <Attributes.Text("[ｦ-ﾟ]")> HanKana
    ''' <summary>半角和文記号＋半角カナ</summary>
    <Attributes.Text("[｡-ﾟ]")> HanKanaSymbol
    ''' <summary>全角カナ</summary>
    <Attributes.Text("[ァ-ヴー]")> ZenKana
    ''' <summary>ひらがな</summary>
    <Attributes.Text("[ぁ-ん]")> ZenHiragana
    ''' <summary>ひらがな+全角カナ</summary>
    <Attributes.Text("[ぁ-ヴー]")> ZenHiraganaKana
End Enum
