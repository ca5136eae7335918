''' <summary>The units of an AI front: AI id and (looked up again each turn) unit number; counter = last slot.</summary>
Public Class AIUnitList
    ''' <summary>
    ''' counter is -1 for an empty list. Only slots 0 to counter are live; the arrays can be longer
    ''' than that.
    ''' </summary>
    Public counter As Integer = -1
    Public AIid(0) As Integer
    Public unr(0) As Integer

    Public Sub add(ByVal tAIid As Integer, ByVal tunr As Integer)
        counter += 1
        If counter > AIid.GetUpperBound(0) Then
            ' Both arrays are resized together so that an AI id and its unit number keep the same
            ' slot. For example, the second add makes counter 1 against an upper bound of 0, so
            ' both arrays grow to bound 10.
            ReDim Preserve AIid(counter * 2 + 8)
            ReDim Preserve unr(counter * 2 + 8)
        End If
        AIid(counter) = tAIid
        unr(counter) = tunr
    End Sub

    Public Function FindAiIDSlot(ByVal tAIid As Integer) As Integer
        ' Only the live slots 0 to counter are searched. The result is the first match, or -1 when
        ' the id is absent or the list is empty.
        Return Array.IndexOf(AIid, tAIid, 0, counter + 1)
    End Function

    Public Function FindUnrSlot(ByVal tunr As Integer) As Integer
        Return Array.IndexOf(unr, tunr, 0, counter + 1)
    End Function

    Public Sub removeAiId(ByVal tAIid As Integer)
        Dim nr As Integer = FindAiIDSlot(tAIid)
        If nr = -1 Then Exit Sub
        ' Later entries shift down one slot, so the order is kept. The old last entry stays beyond
        ' counter.
        For i As Integer = nr To counter - 1
            AIid(i) = AIid(i + 1)
            unr(i) = unr(i + 1)
        Next
        counter -= 1
    End Sub
End Class
