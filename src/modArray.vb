' Byte, integer and string array helpers that resize caller arrays in place through ByRef
' parameters. DelFromArray and InsertIntoArray shift elements with Array.Copy and then resize with
' ReDim Preserve. InsertIntoArray hands the past-the-end case to JoinArrays. The rest format
' arrays as text, convert string arrays, search them or reverse a byte array.
Namespace ModManager
Module modArray

    Friend Sub DelFromArray(ByRef Array1() As Byte, ByVal DelStart As Integer, ByVal DelLength As Integer)
        Dim DelEnd As Integer
        Dim ub As Integer
        ub = UBound(Array1)
        ' A start outside 0..ub leaves the array unchanged.
        If DelStart < 0 Or DelStart > ub Then
            Exit Sub
        End If
        DelEnd = DelStart + DelLength - 1
        ' A range that reaches the end truncates to DelStart elements, and DelStart 0 leaves an
        ' empty array.
        If DelEnd >= ub Then
            ReDim Preserve Array1(DelStart - 1)
            Exit Sub
        End If
        ' Array.Copy handles the overlap, so the tail moves left. For example, 6 elements with
        ' DelStart 1 and DelLength 2 give DelEnd 2, copy 3 items from index 3 to index 1, then
        ' resize to 4 elements.
        Array.Copy(Array1, DelEnd + 1, Array1, DelStart, (ub - DelEnd))
        ReDim Preserve Array1(ub - DelLength)
    End Sub
    Friend Sub InsertIntoArray(ByRef ArrayBase() As Byte, ByRef ArrayToInsert() As Byte, ByVal InsertAt As Integer, Optional ByVal FillSpaceIfBigger As Boolean = False)
        Dim UBoundBase As Integer
        If InsertAt < 0 Then
            Exit Sub
        End If
        UBoundBase = UBound(ArrayBase)
        ' Past the end, FillSpaceIfBigger first pads with zero bytes up to InsertAt-1, so the
        ' block lands at InsertAt. Without it, the block is appended right after the last element.
        If InsertAt > UBoundBase Then
            If FillSpaceIfBigger Then
                ReDim Preserve ArrayBase(InsertAt - 1)
            End If
            JoinArrays(ArrayBase, ArrayToInsert)
            Exit Sub
        End If
        ' For example, {1,2,3} with {9} at 1 grows to {1,2,3,0}, shifts to {1,2,2,3}, then writes
        ' {1,9,2,3}.
        ReDim Preserve ArrayBase(UBoundBase + ArrayToInsert.Length)
        Array.Copy(ArrayBase, InsertAt, ArrayBase, InsertAt + ArrayToInsert.Length, UBoundBase - InsertAt + 1)
        ArrayToInsert.CopyTo(ArrayBase, InsertAt)
    End Sub
    Friend Sub JoinArrays(ByRef Array1() As Byte, ByRef Array2() As Byte)
        Dim LengthArray1 As Integer
        If Array2.Length > 0 Then
            ' The old length is captured before ReDim so Array2 is copied starting just after the
            ' original last element. An empty Array2 leaves Array1 untouched.
            LengthArray1 = Array1.Length
            ReDim Preserve Array1(UBound(Array1) + Array2.Length)
            Array2.CopyTo(Array1, LengthArray1)
        End If
    End Sub
    Friend Sub JoinArrays(ByRef Array1() As String, ByRef Array2() As String)
        Dim LengthArray1 As Integer
        If Array2.Length > 0 Then
            LengthArray1 = Array1.Length
            ReDim Preserve Array1(UBound(Array1) + Array2.Length)
            Array2.CopyTo(Array1, LengthArray1)
        End If
    End Sub
    Friend Sub JoinArrays(ByRef Array1() As Integer, ByRef Array2() As Integer)
        Dim LengthArray1 As Integer
        If Array2.Length > 0 Then
            LengthArray1 = Array1.Length
            ReDim Preserve Array1(UBound(Array1) + Array2.Length)
            Array2.CopyTo(Array1, LengthArray1)
        End If
    End Sub

    Public Function ArrayString(ByVal Data() As Byte, Optional ByVal Seperator As String = ", ") As String
        Dim i As Integer
        For i = 0 To UBound(Data)
            ' The function-name variable starts as Nothing, so {1,2} gives "1, 2". An empty array
            ' skips the loop and returns Nothing.
            ArrayString &= (Data(i))
            If i < UBound(Data) Then
                ArrayString &= Seperator
            End If
        Next
        Return ArrayString
    End Function
    Public Function ArrayString(ByVal Data() As Integer, Optional ByVal Seperator As String = ", ") As String
        Dim i As Integer
        For i = 0 To UBound(Data)
            ArrayString &= (Data(i))
            If i < UBound(Data) Then
                ArrayString &= Seperator
            End If
        Next
        Return ArrayString
    End Function
    Public Function ArrayString(ByVal Data() As String, Optional ByVal Seperator As String = ", ", Optional ByVal Quotes As Boolean = True) As String
        Dim i As Integer
        For i = 0 To UBound(Data)
            If Quotes Then
                ' With Quotes each item is wrapped in double quotes, so {"a","b"} gives "a", "b".
                ArrayString &= """" & Data(i) & """"
            Else
                ArrayString &= (Data(i))
            End If
            If i < UBound(Data) Then
                ArrayString &= Seperator
            End If
        Next
        Return ArrayString
    End Function

    Public Function ConvertArray2Byte(ByVal Input() As String) As Byte()
        Dim Ret() As Byte
        ' Output keeps input positions, and an empty input gives an empty array through ReDim
        ' Ret(-1).
        ReDim Ret(UBound(Input))
        Dim i As Integer
        For i = 0 To UBound(Input)
            Ret(i) = String2Byte(Input(i), 0)
        Next

        Return Ret
    End Function

    Public Function ConvertArray2Integer(ByVal Input() As String) As Integer()
        Dim Ret() As Integer
        ReDim Ret(UBound(Input))
        Dim i As Integer
        For i = 0 To UBound(Input)
            Ret(i) = String2Integer(Input(i), 0)
        Next

        Return Ret
    End Function

    Public Function FindInArray(ByRef theArray() As String, ByVal ToFind As String, Optional ByVal FullString As Boolean = False) As Integer
        Dim j As Integer
        For j = 0 To UBound(theArray)
            If FullString Then
                ' Matching ignores case and returns the first hit or -1. In substring mode an
                ' empty ToFind matches index 0, because IndexOf("") is 0.
                If theArray(j).ToLower = ToFind.ToLower Then
                    Return j
                End If
            Else
                If theArray(j).ToLower.IndexOf(ToFind.ToLower) > -1 Then
                    Return j
                End If
            End If
        Next
        Return -1
    End Function
    Public Function FindInArray(ByRef theArray() As Integer, ByVal ToFind As Integer) As Integer
        Dim j As Integer
        For j = 0 To UBound(theArray)
            If theArray(j) = ToFind Then
                Return j
            End If
        Next
        Return -1
    End Function
    Public Function FindInArray(ByRef theArray() As Byte, ByVal ToFind As Byte) As Integer
        Dim j As Integer
        For j = 0 To UBound(theArray)
            If theArray(j) = ToFind Then
                Return j
            End If
        Next
        Return -1
    End Function
    Public Function TurnArray(ByRef theArray() As Byte) As Byte()
        Dim UB As Integer = UBound(theArray)
        ' Builds a reversed copy and leaves the input as it was, for example {1,2,3} gives
        ' {3,2,1}.
        Dim retByte(UB) As Byte
        Dim j As Integer
        For j = 0 To UB
            retByte(j) = theArray(UB - j)
        Next
        Return retByte
    End Function
End Module
End Namespace
