Imports System.Windows
Imports System.Windows.Controls
Imports WELVANEX.Configurator.ViewModel

''' <summary>
''' Provides templates for display of an I/O's value.
''' </summary>
''' <seealso cref="Controls.DataTemplateSelector" />
Public NotInheritable Class IoTemplateSelector
    Inherits DataTemplateSelector

    ''' <summary>
    ''' Gets or sets the template used for indexed I/O.
    ''' </summary>
    ''' <remarks>
    ''' Indexed I/O values are ASCII characters representing individual bits.
    ''' </remarks>
    Public Property IndexedTemplate As DataTemplate

    ''' <summary>
    ''' Gets or sets the template used for binary I/O.
    ''' </summary>
    ''' <remarks>
    ''' Binary I/O values are ASCII hexadecimal numbers representing multiple bits.
    ''' </remarks>
    Public Property BinaryTemplate As DataTemplate

    ''' <summary>
    ''' Gets or sets the default template used when I/O values are not available.
    ''' </summary>
    Public Property DefaultTemplate As DataTemplate

    ''' <summary>
    ''' Given an item, identify and return an appropriate DataTemplate.
    ''' </summary>
    ''' <param name="item">A data object for which to select a template.</param>
    ''' <param name="container">The associated container.</param>
    ''' <returns>A selected DataTemplate.</returns>
    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        ' Only handle I/O view models.
        Dim io = TryCast(item, IoViewModel)
        ' Items that are not I/O view models go to the base selector, which returns Nothing
        ' and lets WPF pick its usual template.
        If io Is Nothing Then Return MyBase.SelectTemplate(item, container)

        ' Return the appropriate template.
        If io.IsIndexed Then
            ' IsIndexed is tested first, so a view model that reports both indexed and binary
            ' gets the indexed template.
            Return IndexedTemplate
        ElseIf io.IsBinary Then
            Return BinaryTemplate
        Else
            ' Used when neither flag is set.
            Return DefaultTemplate
        End If
    End Function

End Class
