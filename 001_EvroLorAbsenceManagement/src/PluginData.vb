''' <summary>
''' Carries one plugin's identity, version and install settings as plain values. Every property only
''' reads or writes its backing field with no checks, so values such as Nothing or negative numbers
''' pass through unchanged.
''' </summary>
Public Class PluginData

#Region "Declarations"

    Private _PluginID As Integer
    Private _PluginGUID As String
    Private _Name As String
    Private _Version As Version
    Private _Type As Integer
    Private _InstallCount As Integer
    Private _AutoInstall As Boolean
    Private _AutoUpdate As Boolean
    Private _Description As String
    Private _UrlPath As String


#End Region

    ''' <summary>
    ''' Leaves strings and Version as Nothing, numbers at 0 and flags False, for callers that fill
    ''' the properties one by one.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets everything except PluginID, which stays 0 until assigned. Description and urlPath
    ''' default to Nothing, and values are routed through the properties rather than the fields.
    ''' </summary>
    Public Sub New(pluginGUID As String, name As String, version As Version, Type As Integer, installCount As Integer, autoInstall As Boolean, autoUpdate As Boolean, Optional description As String = Nothing, Optional urlPath As String = Nothing)

        Me.PluginGUID = pluginGUID
        Me.Name = name
        Me.Version = version
        Me.Type = Type
        Me.InstallCount = installCount
        Me.AutoInstall = autoInstall
        Me.AutoUpdate = autoUpdate
        Me.Description = description
        Me.UrlPath = urlPath

    End Sub

#Region "Properties"
    Public Property PluginID As Integer
        Get
            Return _PluginID
        End Get
        Set(ByVal value As Integer)
            _PluginID = value
        End Set
    End Property

    Public Property PluginGUID As String
        Get
            Return _PluginGUID
        End Get
        Set(ByVal value As String)
            _PluginGUID = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the Version reference that is passed in.
    ''' </summary>
    Public Property Version As Version
        Get
            Return _Version
        End Get
        Set(ByVal value As Version)
            _Version = value
        End Set
    End Property

    Public Property Type As Integer
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' No range check here, so a negative count is kept as given.
    ''' </summary>
    Public Property InstallCount As Integer
        Get
            Return _InstallCount
        End Get
        Set(ByVal value As Integer)
            _InstallCount = value
        End Set
    End Property

    Public Property AutoInstall As Boolean
        Get
            Return _AutoInstall
        End Get
        Set(ByVal value As Boolean)
            _AutoInstall = value
        End Set
    End Property

    ''' <summary>
    ''' AutoInstall and AutoUpdate are independent, and neither setter changes the other.
    ''' </summary>
    Public Property AutoUpdate As Boolean
        Get
            Return _AutoUpdate
        End Get
        Set(ByVal value As Boolean)
            _AutoUpdate = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a raw string, and nothing here checks its format.
    ''' </summary>
    Public Property UrlPath As String
        Get
            Return _UrlPath
        End Get
        Set(ByVal value As String)
            _UrlPath = value
        End Set
    End Property
#End Region

End Class
