Namespace My.Resources
    ''' <summary>
    ''' The project's resources from Resources.resx.
    ''' </summary>
    Friend Module Resources
        Private ReadOnly Manager As New Global.System.Resources.ResourceManager("wapi_txt.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property idna_chars_txt As String
            Get
                Return Manager.GetString("idna_chars_txt")
            End Get
        End Property
    End Module
End Namespace
