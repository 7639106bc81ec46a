' Holds the four settings groups (qualifier, ACOP, EIP and ToolsNet) that are written to a
' controller together, as one immutable bundle. The constructor rejects any Nothing argument and
' every field is read-only, so each property returns the same non-null object for the life of the
' instance.
Imports System
Imports WELVANEX.Configurator.Model

Namespace EYFR02N.Model
    Friend NotInheritable Class ControllerSettings
        Private ReadOnly _qualifier As QualifierSettings
        Private ReadOnly _acop As AcopSettings
        Private ReadOnly _eip As EipSettings
        Private ReadOnly _toolsNet As ToolsNetSettings

        ''' <summary>
        ''' Every argument is checked before any field is assigned, so a failed check throws
        ''' ArgumentNullException naming that parameter and no partly filled instance is ever
        ''' produced.
        ''' </summary>
        Public Sub New(qualifier As QualifierSettings, acop As AcopSettings, eip As EipSettings, toolsNet As ToolsNetSettings)
            If qualifier Is Nothing Then Throw New ArgumentNullException(NameOf(qualifier))
            If acop Is Nothing Then Throw New ArgumentNullException(NameOf(acop))
            If eip Is Nothing Then Throw New ArgumentNullException(NameOf(eip))
            If toolsNet Is Nothing Then Throw New ArgumentNullException(NameOf(toolsNet))

            _qualifier = qualifier
            _acop = acop
            _eip = eip
            _toolsNet = toolsNet
        End Sub

        Public ReadOnly Property Qualifier As QualifierSettings
            Get
                Return _qualifier
            End Get
        End Property

        Public ReadOnly Property Acop As AcopSettings
            Get
                Return _acop
            End Get
        End Property

        Public ReadOnly Property Eip As EipSettings
            Get
                Return _eip
            End Get
        End Property

        Public ReadOnly Property ToolsNet As ToolsNetSettings
            Get
                Return _toolsNet
            End Get
        End Property
    End Class
End Namespace
