Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the project's own resources (My Project\Resources.resx).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("VScodePrint.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' Edition text put before the version in every window title.
        ''' </summary>
        Friend ReadOnly Property rs_EditionLabel() As String
            Get
                Return ResourceManager.GetString("rs_EditionLabel", resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' Version format: major, minor, build, revision.
        ''' </summary>
        Friend ReadOnly Property rs_Version() As String
            Get
                Return ResourceManager.GetString("rs_Version", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
