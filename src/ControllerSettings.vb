''' <summary>
''' Holds six Model settings objects together in one immutable unit. The constructor checks every
''' argument before storing any of them. Because the fields are ReadOnly and set only there, each
''' property returns a non-Nothing value for the whole life of the instance.
''' </summary>
Friend NotInheritable Class ControllerSettings

#Region "Fields"

    Private ReadOnly _qualifier As Model.QualifierSettings
    Private ReadOnly _acop As Model.AcopSettings
    Private ReadOnly _eip As Model.EipSettings
    Private ReadOnly _toolsNet As Model.ToolsNetSettings
    Private ReadOnly _pfcs As Model.PfcsSettings
    Private ReadOnly _profinet As Model.ProfinetSettings

#End Region

#Region "Constructors"

    ''' <summary>
    ''' All six arguments are checked before any field is assigned. A Nothing argument throws
    ''' ArgumentNullException, and the exception names the first offending parameter in declaration
    ''' order.
    ''' </summary>
    Public Sub New(qualifier As Model.QualifierSettings, acop As Model.AcopSettings, eip As Model.EipSettings, toolsNet As Model.ToolsNetSettings, pfcs As Model.PfcsSettings, profinet As Model.ProfinetSettings)
        If qualifier Is Nothing Then Throw New ArgumentNullException("qualifier")
        If acop Is Nothing Then Throw New ArgumentNullException("acop")
        If eip Is Nothing Then Throw New ArgumentNullException("eip")
        If toolsNet Is Nothing Then Throw New ArgumentNullException("toolsNet")
        If pfcs Is Nothing Then Throw New ArgumentNullException("pfcs")
        If profinet Is Nothing Then Throw New ArgumentNullException("profinet")

        _qualifier = qualifier
        _acop = acop
        _eip = eip
        _toolsNet = toolsNet
        _pfcs = pfcs
        _profinet = profinet
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' This and the other five getters return the stored instance as it is. They need no Nothing
    ''' check, because the constructor has already rejected Nothing.
    ''' </summary>
    Public ReadOnly Property Qualifier As Model.QualifierSettings
        Get
            Return _qualifier
        End Get
    End Property

    Public ReadOnly Property Acop As Model.AcopSettings
        Get
            Return _acop
        End Get
    End Property

    Public ReadOnly Property Eip As Model.EipSettings
        Get
            Return _eip
        End Get
    End Property

    Public ReadOnly Property ToolsNet As Model.ToolsNetSettings
        Get
            Return _toolsNet
        End Get
    End Property

    Public ReadOnly Property Pfcs As Model.PfcsSettings
        Get
            Return _pfcs
        End Get
    End Property

    Public ReadOnly Property Profinet As Model.ProfinetSettings
        Get
            Return _profinet
        End Get
    End Property

#End Region

End Class
