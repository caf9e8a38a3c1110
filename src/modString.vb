Namespace ModManager
''' <summary>
''' Conversions between text and values, and text cutting, as the INI, registry and array helpers use them.
''' </summary>
Friend Module modString
    ''' <summary>Text that is no whole number gives DefaultValue.</summary>
    Friend Function String2Integer(ByVal Text As String, ByVal DefaultValue As Integer) As Integer
        Dim Ret As Integer
        If Integer.TryParse(Trim(Text), Ret) Then Return Ret
        Return DefaultValue
    End Function

    Friend Function String2Byte(ByVal Text As String, ByVal DefaultValue As Byte) As Byte
        Dim Ret As Byte
        If Byte.TryParse(Trim(Text), Ret) Then Return Ret
        Return DefaultValue
    End Function

    ''' <summary>With PointIsDecimal, "1.5" reads as 1.5 whatever the machine's culture.</summary>
    Friend Function String2Single(ByVal Text As String, ByVal PointIsDecimal As Boolean, ByVal DefaultValue As Single) As Single
        Dim Ret As Single
        Dim Culture As Globalization.CultureInfo = IIf(PointIsDecimal, Globalization.CultureInfo.InvariantCulture, Globalization.CultureInfo.CurrentCulture)
        If Single.TryParse(Trim(Text), Globalization.NumberStyles.Float, Culture, Ret) Then Return Ret
        Return DefaultValue
    End Function

    ''' <summary>"True" in any case is True; anything else, and "", is False.</summary>
    Friend Function String2Boolean(ByVal Text As String) As Boolean
        Return LCase(Trim(Text)) = "true"
    End Function

    Friend Function BoolToStr(ByVal Value As Boolean) As String
        Return IIf(Value, "True", "False")
    End Function

    ''' <summary>
    ''' The text between the Count-th OpenMark at or after Start and the CloseMark that follows it;
    ''' "" when either is missing. GetContent("[Mod]", "[", "]", 1, 1) gives "Mod".
    ''' </summary>
    Friend Function GetContent(ByVal Text As String, ByVal OpenMark As String, ByVal CloseMark As String, ByVal Start As Integer, ByVal Count As Integer) As String
        Dim PO As Integer = Start - Len(OpenMark)
        For i As Integer = 1 To Count
            PO = InStr(PO + Len(OpenMark), Text, OpenMark)
            If PO = 0 Then Return ""
        Next
        Dim PC As Integer = InStr(PO + Len(OpenMark), Text, CloseMark)
        If PC = 0 Then Return ""
        Return Mid2(Text, PO + Len(OpenMark), PC - 1)
    End Function

    ''' <summary>The first Length characters; a negative Length leaves out that many at the end ("data.bin", -3 gives "data.").</summary>
    Friend Function MidLeft(ByVal Text As String, ByVal Length As Integer) As String
        If Length < 0 Then Length += Len(Text)
        Return Left(Text, Math.Max(Length, 0))
    End Function

    ''' <summary>The characters from position StartPos to EndPos, both counted from 1 and included.</summary>
    Friend Function Mid2(ByVal Text As String, ByVal StartPos As Integer, ByVal EndPos As Integer) As String
        Return Mid(Text, StartPos, Math.Max(EndPos - StartPos + 1, 0))
    End Function
End Module
End Namespace
