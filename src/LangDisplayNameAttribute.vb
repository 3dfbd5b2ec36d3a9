' Supplies a property display name looked up through a shared language-support object, with the
' given English text as fallback text. The shared LangSupport field must be assigned before
' display names are read. While it is Nothing, or when the display text is empty, the base
' DisplayName is returned.
Imports System.ComponentModel

Public Class LangDisplayNameAttribute
    Inherits DisplayNameAttribute

    ''' <summary>
    ''' Shared by all instances, so one assignment switches every attribute to translated text.
    ''' </summary>
    Public Shared LangSupport As Calrevel.Common.LangSupport

    Private ReadOnly _code As Integer
    Private ReadOnly _sectionName As String
    Private ReadOnly _displayName As String

    Public Sub New(ByVal code As Integer, ByVal displayName As String)
        MyBase.New(displayName)
        _code = code
        _displayName = displayName
    End Sub

    Public Sub New(ByVal code As Integer, ByVal sectionName As String, ByVal displayName As String)
        MyBase.New(displayName)
        _code = code
        _sectionName = sectionName
        _displayName = displayName
    End Sub

    ''' <summary>
    ''' A section name selects the section lookup; without one, the plain code lookup is used. Both
    ''' pass the English text as fallback.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            If LangSupport IsNot Nothing AndAlso Not String.IsNullOrEmpty(_displayName) AndAlso Not String.IsNullOrEmpty(_sectionName) Then
                Return LangSupport.GetLangSectionTextEx(_sectionName, _code, _displayName)
            ElseIf LangSupport IsNot Nothing AndAlso Not String.IsNullOrEmpty(_displayName) Then
                Return LangSupport.GetLangTextEx(_code, _displayName)
            End If

            Return MyBase.DisplayName
        End Get
    End Property
End Class
