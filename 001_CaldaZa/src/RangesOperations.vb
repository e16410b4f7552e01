''' <summary>
''' Parses and queries page-range strings such as "1-3,5,7-last". CRange holds inclusive bounds,
''' where a negative end counts back from the last item: -1 is the last item and -2 the one before
''' it. CRangesCollection.Add splits the text on commas or semicolons into CRange entries, which
''' IsItemInCollection tests and ToString writes back. IntersectionWith resolves a negative end
''' against a closed partner range, so an open range can be clipped to a real item count.
''' </summary>
Class CRange
    Public Const                MAXVALUE As Integer = 32767
    Public Const                nLAST As Integer = -1
    Public Const                sLAST As String = "last"
    Public Const                sALL As String = "all"
    Public                      m_nFirst As Integer
    Public                      m_nLast As Integer

    Public Sub                  New()
    End Sub
    Public Sub                  New(ByVal first As Integer, ByVal last As Integer)
        m_nFirst = first
        m_nLast = last
    End Sub
    Public Sub                  New(r As CRange)
        m_nFirst = r.m_nFirst
        m_nLast = r.m_nLast
    End Sub

    Public Function             IsItemInRange(nItemNum As Integer) As Boolean
        ' Any negative end is treated as open-ended here, so 3-last contains every item from 3
        ' upward.
        If (m_nLast < 0) Then
            Return nItemNum >= m_nFirst
        End If
        Return nItemNum >= m_nFirst And nItemNum <= m_nLast
    End Function
    Public Function             IntersectionWith(r2 As CRange) As CRange
        Dim                     r As New CRange
        r.m_nFirst = Math.Max(r2.m_nFirst, m_nFirst)
        Dim                     nSecondLast As Integer = r2.m_nLast
        ' A negative end is resolved against a closed r2's end as nSecondLast + 1 + m_nLast; e.g. with r2 =
        ' 1-10, an end of -1 gives 10 and -2 gives 9.
        Dim                     nFirstLast As Integer = If(m_nLast < 0 And nSecondLast >= 0, nSecondLast - (nLAST - m_nLast), m_nLast)
        ' When only r2 is open-ended, the resolved end of this range wins. Otherwise the smaller
        ' end wins: for example, 1-last against 1-10 gives 1-10, and when both ends are negative,
        ' -1 and -2 give -2.
        r.m_nLast = If(nSecondLast < 0 And nFirstLast >= 0, nFirstLast, Math.Min(nSecondLast, nFirstLast))

        ' An empty result is reported as Nothing only when at least one end is concrete: 1-5
        ' against 7-10 gives first 7 and last 5, so the result is Nothing.
        If ((nSecondLast >= 0 Or nFirstLast >= 0) And r.m_nFirst > r.m_nLast) Then
            Return Nothing
        End If
        Return                      r
    End Function
    Public Function             Length() As Integer
        ' Gives the inclusive count for a closed range: 3-7 gives 5.
        Return m_nLast - m_nFirst + 1
    End Function

    Public Overrides Function   ToString() As String
        If (m_nFirst = m_nLast) Then
            Return m_nFirst.ToString()
        End If
        Return m_nFirst.ToString() + "-" + m_nLast.ToString()
    End Function
End Class

Class CRangesCollection
    Protected   m_RangesList As List(Of CRange)

    Public      Sub         New()
        m_RangesList = New List(Of CRange)
    End Sub

    Public      Function    GetItemsQuantity() As Integer
        Return m_RangesList.Count
    End Function
    Public      Function    GeItem(i As Integer) As CRange
        If (i < 0 Or i >= GetItemsQuantity()) Then
            ' An out-of-range index throws rather than returning Nothing.
            Throw New System.ApplicationException()
        End If
        Return m_RangesList(i)
    End Function
    Public      Sub         Clear()
        m_RangesList.Clear()
    End Sub
    Private     Sub         Add(ByVal nFirst As Integer, ByVal nLast As Integer)
        Dim                 r As New CRange(nFirst, nLast)
        m_RangesList.Add(r)
    End Sub

    Public      Function    GetSeparatorPosition(ByRef s As String, ch As Char) As Integer        'searching for the coma
        Dim                 x As Integer = s.IndexOf(ch)
        If (x < 0) Then
            ' Returns 0 for "not found", which Add reads as "take the rest of the string".
            Return 0
        End If
        Return              x
    End Function
    Public      Function    Str2Int(ByVal s As String) As Integer
        Dim                 aCharsToTrim() As Char = {"["c, "]"c, "("c, ")"c}
        s = s.Trim(aCharsToTrim) 'special characters [ , ] and ( , ) are not considered a parsing error
        Dim                 nSeparatorPos As Integer = s.IndexOf("-")
        If (nSeparatorPos < 0) Then
            ' Add lowercases its input first, so "LAST" also maps to -1.
            If (CRange.sLAST = s) Then
                Return CRange.nLAST
            End If
            Return              Convert.ToInt32(s)
        End If

        'expression can be like this: N-M
        Dim                 ss As String = s.Substring(0, nSeparatorPos)
        Dim                 es As String = s.Substring(nSeparatorPos + 1, s.Length - nSeparatorPos - 1)
        ' A dash inside brackets encodes a relative end: "(last-1)" is trimmed to "last-1" and
        ' gives -1 - 1 = -2, the item before the last.
        Return              Str2Int(ss) - Str2Int(es)
    End Function
    Public      Sub         Add(sRange As String)
        Dim                 nPos As Integer = 0
        Dim                 s As String
        Dim                 nSeparabotPos As Integer

        If (Not String.IsNullOrEmpty(sRange)) Then
            sRange = sRange.Replace(";", ",") 'just for convenience: string can contain "," or ";" as separator
            ' Leading and trailing separators are trimmed so the loop does not begin or end on an
            ' empty piece.
            sRange = sRange.Trim(","c)
            While (nPos < sRange.Length)
                s = sRange.Substring(nPos)
                nSeparabotPos = GetSeparatorPosition(s, ","c)
                If (nSeparabotPos = 0) Then
                    nSeparabotPos = s.Length
                End If
                s = s.Substring(0, nSeparabotPos).ToLower() 'Substring result can be a single number or "" if previous separator is at the end of the string
                Dim                 nFirst As Integer
                Dim                 nLast As Integer

                'let's check whether it is a range or not
                Dim                 nDashPos As Integer = s.IndexOf("-")
                ' Only the first dash splits a range, so in "1-(last-1)" the end part "(last-1)"
                ' is handed to Str2Int whole.
                If (nDashPos < 0) Then
                    nFirst = Str2Int(s) 'single number
                    nLast = nFirst
                Else
                    'range
                    Dim                 sFirst As String = s.Substring(0, nDashPos)
                    Dim                 sLast As String = s.Substring(nDashPos + 1, s.Length - nDashPos - 1)
                    nFirst = Str2Int(sFirst)
                    nLast = Str2Int(sLast)
                End If
                Add(nFirst, nLast)
                ' Moving past the separator's index plus one starts the next piece after the
                ' comma.
                nPos += nSeparabotPos + 1
            End While
        End If
    End Sub
    Public      Function    IsItemInCollection(nItemNum As Integer) As Boolean
        For Each r As CRange In m_RangesList
            If (r.IsItemInRange(nItemNum)) Then
                Return True
            End If
        Next
        Return                      False
    End Function
    Public Overrides Function   ToString() As String
        Dim s As String = ""
        For i As Integer = 0 To GetItemsQuantity() - 1
            ' Any() on the string checks whether anything has been written yet, so a comma goes
            ' only between entries.
            If s.Any Then
                s += ","
            End If
            Dim r As CRange = GeItem(i)
            If (r.m_nFirst = r.m_nLast) Then
                s += r.m_nFirst.ToString()
            Else
                s += r.m_nFirst.ToString() + "-" + r.m_nLast.ToString()
            End If
        Next
        Return s
    End Function
End Class
