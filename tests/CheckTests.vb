' The rules that adding a record rests on. A name is part repeated times, then tail.
Public Class CheckTests
    ''' <summary>
    ''' Each name is part repeated times, then tail: 63 times abc. plus com is 255 characters and
    ''' passes, plus comx is 256 and fails, and 64 x's form one 64-character label, which fails.
    ''' </summary>
    <Theory>
    <InlineData(True, "example.", 1, "com")>
    <InlineData(True, "a.bc")>
    <InlineData(True, "abc.", 63, "com")>
    <InlineData(False, "abc.", 63, "comx")>
    <InlineData(False, "a.b")>
    <InlineData(False, "abcdef")>
    <InlineData(False, "example.c")>
    <InlineData(False, "example.c-m")>
    <InlineData(False, "example..com")>
    <InlineData(False, "-example.com")>
    <InlineData(False, "ex--ample.com")>
    <InlineData(False, "_acme.example.com")>
    <InlineData(False, "Example.com")>
    <InlineData(False, "x", 64, ".com")>
    Public Sub DomainNames(expected As Boolean, part As String, Optional times As Integer = 1, Optional tail As String = "")
        Assert.Equal(expected, Check.IsValidDomain(String.Concat(Enumerable.Repeat(part, times)) & tail))
    End Sub

    ''' <summary>
    ''' A label may start with one underscore but not hold two in a row; 127 times x. plus x is 255
    ''' characters and passes, plus xx is 256 and fails.
    ''' </summary>
    <Theory>
    <InlineData(True, "_acme-challenge")>
    <InlineData(True, "_dmarc.mail")>
    <InlineData(True, "x.", 127, "x")>
    <InlineData(False, "x.", 127, "xx")>
    <InlineData(False, "")>
    <InlineData(False, "a__b")>
    <InlineData(False, "a--b")>
    <InlineData(False, "-ab")>
    <InlineData(False, "ab-")>
    <InlineData(False, "a..b")>
    <InlineData(False, "a*b")>
    <InlineData(False, "x", 64)>
    Public Sub RecordNames(expected As Boolean, part As String, Optional times As Integer = 1, Optional tail As String = "")
        Assert.Equal(expected, Check.IsValidRecordName(String.Concat(Enumerable.Repeat(part, times)) & tail))
    End Sub

    ''' <summary>
    ''' Each é takes two bytes in UTF-8; 1 and 5120 of them pass, while 0 and 5121 fail.
    ''' </summary>
    <Theory>
    <InlineData(True, 1)>
    <InlineData(True, 5120)>
    <InlineData(False, 0)>
    <InlineData(False, 5121)>
    Public Sub TxtValues(expected As Boolean, length As Integer)
        Assert.Equal(expected, Check.IsValidTxtValue(New String("é"c, length)))
    End Sub

    ''' <summary>
    ''' Rows are padded with dots to 80 characters: 10 m's, 68 dots and OK make 80, while a
    ''' 100-character message overruns and gets 3 dots before Failed.
    ''' </summary>
    <Theory>
    <InlineData(10, 0, "OK", 68)>
    <InlineData(100, 1, "Failed", 3)>
    Public Sub RecordRows(messageLength As Integer, result As Integer, text As String, dots As Integer)
        Assert.Equal(New String("m"c, messageLength) & New String("."c, dots) & text,
                     App.RecordRow(New String("m"c, messageLength), CType(result, App.Result)))
    End Sub
End Class
