' Attaches a display string to any code element and reads it back from an enum member through
' reflection. The public GetText finds the enum value's declared field by name. The private
' overload then returns the Text of the first TextAttribute on that field, and each lookup that
' finds nothing returns Nothing.
Namespace Attributes
<AttributeUsage(AttributeTargets.All)> _
Public Class TextAttribute
    Inherits Attribute

    Private _text As String

    Public Property Text() As String
        Get
            Return _text
        End Get
        Private Set(ByVal value As String)
            _text = value
        End Set
    End Property

    Public Sub New(ByVal text As String)
        Me.Text = text
    End Sub

    Public Shared Function GetText(ByVal enumValue As [Enum]) As String
        Dim name As String
        Dim enumType As Type = enumValue.GetType()
        name = [Enum].GetName(enumType, enumValue)
        ' An integer cast to the enum with no matching member has no name.
        If name Is Nothing Then
            Return Nothing
        End If
        Return GetText(enumType.GetField(name))
    End Function

    Private Shared Function GetText(ByVal member As Reflection.MemberInfo) As String
        Dim textAttr As TextAttribute
        Dim attrs As Attribute() = TryCast(member.GetCustomAttributes(GetType(TextAttribute), True), Attribute())
        If attrs Is Nothing OrElse attrs.Length = 0 Then
            Return Nothing
        End If
        textAttr = TryCast(attrs(0), TextAttribute)
        Return textAttr.Text
    End Function
End Class
End Namespace
