' Wraps existing arrays of MimePart and XContainer so callers get an index, a Count and a For Each
' over them. Each wrapper stores the caller's array reference as given, so changes to that array's
' elements show through Item, Items and enumeration. Indexes are zero-based, and an index outside
' the array throws IndexOutOfRangeException.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Xml.Linq
Imports MimeKit

Public Class COMAttachments
    Implements IEnumerable(Of MimePart)

    ''' <summary>
    ''' Holds the array passed to the constructor; the class never replaces or resizes it.
    ''' </summary>
    Dim m_Array() As MimePart
    Public Sub New(p_Array() As MimePart)
        m_Array = p_Array
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As MimePart
        Get
            Return m_Array(index)
        End Get
    End Property

    ''' <summary>
    ''' Hands out the stored array itself, so a caller writing to it changes what this wrapper
    ''' returns.
    ''' </summary>
    Public ReadOnly Property Items() As MimePart()
        Get
            Return m_Array
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Array.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of MimePart) Implements IEnumerable(Of MimePart).GetEnumerator
        ' The cast is needed because an array's own GetEnumerator is the non-generic one.
        Return CType(m_Array, IEnumerable(Of MimePart)).GetEnumerator()
    End Function

    ''' <summary>
    ''' Private, so the non-generic enumerator is reached only through the IEnumerable interface.
    ''' </summary>
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Array.GetEnumerator()
    End Function
End Class

Public Class COMElements
    Implements IEnumerable(Of XContainer)

    Dim m_Array() As XContainer
    Public Sub New(p_Array() As XContainer)
        m_Array = p_Array
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As COMElement
        Get
            ' A new COMElement is built on every read, so two reads of the same index return
            ' distinct wrapper objects.
            Return New COMElement(m_Array(index))
        End Get
    End Property

    Public ReadOnly Property Items() As XContainer()
        Get
            Return m_Array
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Array.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of XContainer) Implements IEnumerable(Of XContainer).GetEnumerator
        Return CType(m_Array, IEnumerable(Of XContainer)).GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Array.GetEnumerator()
    End Function
End Class
