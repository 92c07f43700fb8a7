Namespace My.Resources
    ' The project's own resources: the window icon, a blank placeholder kept as an embedded .ico.
    Friend Module Resources
        Friend ReadOnly Property WEREWOLF As Icon
            Get
                Using stream = GetType(Resources).Assembly.GetManifestResourceStream("WerewolfGame3.WEREWOLF.ico")
                    Return New Icon(stream)
                End Using
            End Get
        End Property
    End Module
End Namespace
