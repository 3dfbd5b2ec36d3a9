Imports System.Windows.Forms

Partial Public Class ChmHelpService

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ChmHelpService" /> class that shows the help file
    ''' through Windows Forms' Help utility for the given parent control.
    ''' </summary>
    ''' <param name="helpPath">Fully qualified path to the help .chm file.</param>
    ''' <param name="parent">The control that parents the help dialog; may be Nothing.</param>
    Public Sub New(helpPath As String, parent As Control)
        Me.New(helpPath,
               Sub(navigator As HelpNavigator) Help.ShowHelp(parent, helpPath, navigator),
               Sub(topicId As Integer) Help.ShowHelp(parent, helpPath, HelpNavigator.TopicId, topicId))
    End Sub

End Class
