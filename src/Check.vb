''' <summary>
''' Validates the tool's input: domain names, record names with their labels, and TXT values. Whole
''' names are wrapped in the Domain type, and the Label of each level from 1 to MaxLevel goes
''' through a label validator. Each label validator applies length and hyphen rules, then calls
''' ContainOnlyValidCharacters. That check compares every code point, as uppercase hex, against
''' lines of the idna_chars_txt resource plus a hyphen and a kind-specific extra. TXT values are
''' checked for length only.
''' </summary>
Public Class Check
    Public Enum ContentType
        TxtValue
        DomainName
        SubRecord
        Label
    End Enum

    Public Shared Function IsValidRecordName(idnString As String) As Boolean
        If (idnString.Length > 255 OrElse idnString.Length < 1) Then
            Return False
        End If

        ' Every level must pass the sub-record rules, so a single underscore is allowed in any
        ' level of a record name.
        Dim Domain As New Domain(idnString)
        Dim isValid As Boolean = True
        For i As Integer = 1 To Domain.MaxLevel
            isValid = IsValidSubRecordName(Domain(i).Label)
            If Not isValid Then
                Return False
            End If
        Next
        Return isValid
    End Function

    Public Shared Function IsValidSubRecordName(idnString As String) As Boolean
        If (idnString.Length > 63 OrElse idnString.Length < 1) Then
            Return False
        End If
        ' A doubled hyphen is rejected anywhere in the label, so a label such as xn--abc fails.
        If (idnString.Contains("--")) Then
            Return False
        End If
        ' Single underscores pass through the SubRecord character set; only a doubled one is
        ' refused here.
        If (idnString.Contains("__")) Then
            Return False
        End If
        If (idnString.StartsWith("-")) Then
            Return False
        End If
        If (idnString.EndsWith("-")) Then
            Return False
        End If
        If Not ContainOnlyValidCharacters(ContentType.SubRecord, idnString) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses the same length and hyphen rules as IsValidSubRecordName but with the Label character
    ''' set, which adds no underscore, so any underscore fails.
    ''' </summary>
    Public Shared Function IsValidLabel(idnString As String) As Boolean
        If (idnString.Length > 63 OrElse idnString.Length < 1) Then
            Return False
        End If
        If (idnString.Contains("--")) Then
            Return False
        End If
        If (idnString.StartsWith("-")) Then
            Return False
        End If
        If (idnString.EndsWith("-")) Then
            Return False
        End If
        If Not ContainOnlyValidCharacters(ContentType.Label, idnString) Then
            Return False
        End If
        Return True
    End Function

    Public Shared Function IsValidTxtValue(value As String) As Boolean
        ' Length 1 to 5120 is the only real rule, since ContainOnlyValidCharacters accepts any
        ' TxtValue.
        If (value.Length > 5120 OrElse value.Length < 1) Then
            Return False
        End If
        Return ContainOnlyValidCharacters(ContentType.TxtValue, value)
    End Function

    Public Shared Function IsValidDomain(domainName As String) As Boolean
        ' A name shorter than 4 characters fails here, before any Domain is built.
        If (domainName.Length > 255 OrElse domainName.Length < 4) Then
            Return False
        End If

        Dim Domain As New Domain(domainName)
        If (Domain.MaxLevel < 2) Then
            Return False
        End If
        If (Domain(1)?.FullName.Length < 2 OrElse Domain(1)?.FullName.Contains("-")) Then
            Return False
        End If
        ' Checked on the raw string, so consecutive dots fail regardless of the per-level checks
        ' below.
        If (domainName.Contains("..")) Then
            Return False
        End If

        Dim isValid As Boolean = True
        For i As Integer = 1 To Domain.MaxLevel
            isValid = IsValidLabel(Domain(i).Label)
            If Not isValid Then
                Return False
            End If
        Next
        Return isValid
    End Function

    Public Shared Function ContainOnlyValidCharacters(contentKind As ContentType, inputString As String) As Boolean
        ' The resource is re-read and split on every call. Any line ending counts as a separator,
        ' and blank lines are dropped.
        Dim IdnaCharsList As New ArrayList(My.Resources.idna_chars_txt.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries))

        If contentKind = ContentType.TxtValue Then
            Return True
        End If

        ' A hyphen is allowed for every kind that reaches here. The dot is added only for
        ' DomainName, and the underscore only for SubRecord.
        IdnaCharsList.Add("002D")
        If contentKind = ContentType.DomainName Then
            IdnaCharsList.Add("002E")
        ElseIf contentKind = ContentType.SubRecord Then
            IdnaCharsList.Add("005F")
        End If

        For i = 0 To inputString.Length - 1
            ' A surrogate pair is converted once, at its high half; a lone half is not valid.
            If i > 0 AndAlso Char.IsSurrogatePair(inputString(i - 1), inputString(i)) Then Continue For
            If Char.IsSurrogate(inputString(i)) AndAlso Not Char.IsSurrogatePair(inputString, i) Then Return False
            ' At the high half of a pair this returns the combined code point, so a supplementary
            ' character is checked once as a whole.
            Dim u As Integer = Char.ConvertToUtf32(inputString, i)
            ' X4 gives uppercase hex with at least four digits: 'a' becomes 0061 and U+1F600
            ' becomes 1F600. List lines must use this same form to match.
            Dim HexStr As String = u.ToString("X4")
            If Not IdnaCharsList.Contains(HexStr) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
