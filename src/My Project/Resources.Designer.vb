Namespace My.Resources

    ''' <summary>
    ''' The module's strings, from My Project\Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private m_ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If m_ResourceManager Is Nothing Then
                    m_ResourceManager = New Global.System.Resources.ResourceManager("TORRANOR.Module.ADE.Resources", GetType(Resources).Assembly)
                End If
                Return m_ResourceManager
            End Get
        End Property

        Friend ReadOnly Property strDeleteNodeQuestion As String
            Get
                Return ResourceManager.GetString("strDeleteNodeQuestion")
            End Get
        End Property

    End Module

End Namespace
