'------------------------------------------------------------------------------
' The strongly typed access to Resources.resx (manifest name DecoLibrary.Resources).
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DecoLibrary.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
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

        ''' <summary>The DCIEM repetitive table (factors, then no-decompression limits in feet and in metres).</summary>
        Friend ReadOnly Property DCIEM_Repetitive() As String
            Get
                Return ResourceManager.GetString("DCIEM_Repetitive", resourceCulture)
            End Get
        End Property

        ''' <summary>The Norwegian repetitive table (group adjustment, then penalties).</summary>
        Friend ReadOnly Property Norwegian_Repetitive() As String
            Get
                Return ResourceManager.GetString("Norwegian_Repetitive", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
