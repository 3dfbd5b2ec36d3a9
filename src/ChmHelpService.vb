Imports System.IO
Imports System.Windows.Forms

Partial Public Class ChmHelpService
    ''' <summary>
    ''' Name of the system setting that holds the default help choice.
    ''' </summary>
    Public Const SystemSetting_Name As String = "HelpDefault"

    Private ReadOnly _helpPath As String
    Private ReadOnly _startProcess As Action(Of HelpNavigator)
    Private ReadOnly _startProcessForTopic As Action(Of Integer)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ChmHelpService" /> class using the Help utility provided by the Windows Forms infrastructure.
    ''' </summary>
    ''' <param name="helpPath">Fully qualified path to the help .chm file.</param>
    Public Sub New(helpPath As String)
        ' The cast to Control picks the overload whose second parameter is a Control rather than
        ' the delegate overload.
        Me.New(helpPath, CType(Nothing, Control))
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ChmHelpService" /> class.
    ''' </summary>
    ''' <param name="helpPath">Fully qualified path to the help .chm file.</param>
    ''' <param name="startProcess">Delegate that should be used to display the help file.</param>
    ''' <param name="startProcessForTopic">Delegate that should be used to display a topic ID specific help file.</param>
    ''' <remarks>
    ''' This overload is used for unit testing.
    ''' </remarks>
    Friend Sub New(helpPath As String, startProcess As Action(Of HelpNavigator), startProcessForTopic As Action(Of Integer))
        _helpPath = helpPath
        _startProcess = startProcess
        _startProcessForTopic = startProcessForTopic
    End Sub

    ''' <summary>
    ''' Determines whether a help file is associated with the Calrevel system.
    ''' </summary>
    ''' <returns>
    '''   <c>true</c> if the help file is associated with the Calrevel system; otherwise, <c>false</c>.
    ''' </returns>
    ''' <remarks>
    ''' The file must be avilable in order for help to be associated.  A sub-directory called "Language"
    ''' underneath the base help directory may contain subordinate help files, however, this is not
    ''' verified by this method.
    ''' </remarks>
    Public Function HelpAvailable() As Boolean
        ' An empty path and a missing file both count as no help, so ShowHelp then does nothing.
        If String.IsNullOrEmpty(_helpPath) OrElse Not File.Exists(_helpPath) Then
            Return False
        End If

        Return True
    End Function

    Public Sub ShowHelp(appCode As String, objectId As Integer, preferredLangIniFile As String)
        If HelpAvailable() Then
            ' Search, Index and Contents each open one navigator. Any other value opens the
            ' contents first and then, unless zero, that topic. For example, 42 opens contents and
            ' then topic 42, while -4 opens contents and then topic -4.
            Select Case objectId
                Case HelpContextId.Search
                    _startProcess(HelpNavigator.Find)
                Case HelpContextId.Index
                    _startProcess(HelpNavigator.Index)
                Case HelpContextId.Contents
                    _startProcess(HelpNavigator.TableOfContents)
                Case Else
                    'initialize the contents
                    _startProcess(HelpNavigator.TableOfContents)
                    If Not objectId = 0 Then
                        _startProcessForTopic(objectId)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' These are negative so they differ from zero, which ShowHelp reads as "no topic".
    ''' </summary>
    Public Enum HelpContextId
        Search = -3
        Index = -2
        Contents = -1
    End Enum
End Class
