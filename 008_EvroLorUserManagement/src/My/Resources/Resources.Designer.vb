Namespace My.Resources

    ''' <summary>
    ''' The texts of Resources.resx. The project's RootNamespace is empty, so this module is
    ''' My.Resources.Resources and the resx is embedded under the name given in App.vbproj.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EvroLor.UserManagement.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property WORD_Standard() As String
            Get
                Return ResourceManager.GetString("WORD_Standard")
            End Get
        End Property

        Friend ReadOnly Property WORD_Assistant() As String
            Get
                Return ResourceManager.GetString("WORD_Assistant")
            End Get
        End Property

        Friend ReadOnly Property WORD_Leader() As String
            Get
                Return ResourceManager.GetString("WORD_Leader")
            End Get
        End Property

        Friend ReadOnly Property WORD_Aries() As String
            Get
                Return ResourceManager.GetString("WORD_Aries")
            End Get
        End Property

        Friend ReadOnly Property WORD_Taurus() As String
            Get
                Return ResourceManager.GetString("WORD_Taurus")
            End Get
        End Property

        Friend ReadOnly Property WORD_Gemini() As String
            Get
                Return ResourceManager.GetString("WORD_Gemini")
            End Get
        End Property

        Friend ReadOnly Property WORD_Cancer() As String
            Get
                Return ResourceManager.GetString("WORD_Cancer")
            End Get
        End Property

        Friend ReadOnly Property WORD_Leo() As String
            Get
                Return ResourceManager.GetString("WORD_Leo")
            End Get
        End Property

        Friend ReadOnly Property WORD_Virgo() As String
            Get
                Return ResourceManager.GetString("WORD_Virgo")
            End Get
        End Property

        Friend ReadOnly Property WORD_Libra() As String
            Get
                Return ResourceManager.GetString("WORD_Libra")
            End Get
        End Property

        Friend ReadOnly Property WORD_Scorpio() As String
            Get
                Return ResourceManager.GetString("WORD_Scorpio")
            End Get
        End Property

        Friend ReadOnly Property WORD_Sagittarius() As String
            Get
                Return ResourceManager.GetString("WORD_Sagittarius")
            End Get
        End Property

        Friend ReadOnly Property WORD_Capricornus() As String
            Get
                Return ResourceManager.GetString("WORD_Capricornus")
            End Get
        End Property

        Friend ReadOnly Property WORD_Aquarius() As String
            Get
                Return ResourceManager.GetString("WORD_Aquarius")
            End Get
        End Property

        Friend ReadOnly Property WORD_Pisces() As String
            Get
                Return ResourceManager.GetString("WORD_Pisces")
            End Get
        End Property
    End Module
End Namespace
