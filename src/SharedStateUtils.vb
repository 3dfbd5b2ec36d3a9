Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Collections.Specialized

''' <summary>
''' Process-wide store of string values and Y/N flags, held in one shared StringDictionary, with
''' every write serialised on a shared lock object.
''' </summary>
Friend NotInheritable Class SharedStateUtils
    Private Sub New()

    End Sub

    ''' <summary>
    ''' StringDictionary stores keys in lower case, so lookups ignore case: "Flag" and "FLAG" name
    ''' the same entry.
    ''' </summary>
    Private Shared _store As New StringDictionary()
    Private Shared _lock As New Object()

    ''' <summary>
    ''' A missing key returns an empty string, which looks the same as a key stored with an empty
    ''' value.
    ''' </summary>
    Friend Shared Function GetString(ByVal key As String) As String
        InitStore()

        If (_store.ContainsKey(key)) Then
            Return _store.Item(key)
        End If

        Return String.Empty
    End Function
    Friend Shared Sub SetString(ByVal key As String, ByVal value As String)
        InitStore()

        SyncLock _lock
            If (_store.ContainsKey(key)) Then
                _store.Item(key) = value
            Else
                _store.Add(key, value)
            End If
        End SyncLock
    End Sub

    Friend Shared Function GetBool(ByVal key As String) As Boolean
        InitStore()

        ' A flag reads True only when it is stored as "Y"; a missing key or any other value reads
        ' False.
        Return _store.ContainsKey(key) AndAlso _store.Item(key) = "Y"
    End Function
    Friend Shared Sub SetBool(ByVal key As String, ByVal value As Boolean)
        InitStore()

        SyncLock _lock
            If (_store.ContainsKey(key)) Then
                _store.Item(key) = If(value, "Y", "N")
            Else
                _store.Add(key, If(value, "Y", "N"))
            End If
        End SyncLock
    End Sub

    Private Shared Sub InitStore()
        If (_store Is Nothing) Then
            Dim newStore As New StringDictionary()
            ' CompareExchange installs the new dictionary only if the field is still Nothing, so
            ' concurrent callers end up sharing one instance.
            Interlocked.CompareExchange(Of StringDictionary)(_store, newStore, Nothing)
        End If
    End Sub

End Class
