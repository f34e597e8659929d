''' <summary>
''' Holds plain data for API credentials, responses and settings, and splits a dotted domain name
''' into levels numbered from the rightmost label, each keeping its own label and the suffix ending
''' with it.
''' </summary>
Public Class WapiCredentials
    Public Login As String
    Public Password As String
End Class

Public Class WapiResponse
    Public Code As String
    Public Result As String
End Class

Public Class Config
    Public CredentialsFile As String
    Public WapiUrl As String
End Class

Public Class DomainLevel
    Public FullName As String
    Public Label As String
End Class

Public Class Domain
    Private ReadOnly _levelDict As New Dictionary(Of Integer, DomainLevel)
    Private _OriginalName As String
    Private _MaxLevel As Integer
    Public Sub New(domainName As String)
        Dim nameArr() As String = domainName.Split("."c)
        _OriginalName = domainName
        ' Counts every piece of the split, so empty labels from doubled or trailing dots become
        ' levels too.
        _MaxLevel = nameArr.Count
        ' For "a.b.com", level 1 is "com", level 2 is "b.com" with label "b", and level 3 is
        ' "a.b.com" with label "a".
        For i As Integer = 1 To nameArr.Count
            Dim lvl As New DomainLevel With {
                    .FullName = String.Join(".", nameArr.Skip(nameArr.Count - i)),
                    .Label = nameArr.ElementAt(nameArr.Count - i)
                    }

            _levelDict.Add(i, lvl)
        Next
    End Sub

    Default Public ReadOnly Property Level(lvl As Integer) As DomainLevel
        Get
            ' Levels outside 1 to MaxLevel return Nothing instead of throwing.
            If (_levelDict.ContainsKey(lvl)) Then
                Return _levelDict(lvl)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property OriginalName As String
        Get
            Return _OriginalName
        End Get
    End Property

    Public ReadOnly Property MaxLevel As Integer
        Get
            Return _MaxLevel
        End Get
    End Property
End Class
