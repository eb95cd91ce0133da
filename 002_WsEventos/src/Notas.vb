Option Explicit On
Imports System.Collections
Imports System.Runtime.InteropServices

''' <summary>
''' Holds NotasX items in a Visual Basic Collection, which counts positions from 1.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class Notas
    Implements iNotas, IEnumerable

    Private mCol As Collection

    ''' <summary>
    ''' Stores a fresh NotasX and returns that same instance, so callers fill its properties after
    ''' it is already listed.
    ''' </summary>
    Public Function Add() As NotasX Implements iNotas.Add
        'create a new object
        Dim objNewMember As NotasX
        objNewMember = New NotasX

        mCol.Add(objNewMember)

        'return the object created
        Add = objNewMember
        objNewMember = Nothing

    End Function


    ''' <summary>
    ''' A number selects a 1-based position and a string selects a key; Add stores no keys, so only
    ''' positions reach the items it adds.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As NotasX
        Get
            Item = mCol(vntIndexKey)
        End Get
    End Property


    Public ReadOnly Property Count() As Integer Implements iNotas.Count
        Get
            Count = mCol.Count
        End Get
    End Property


    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Uses the same index rules as Item; an unknown position or key throws.
    ''' </summary>
    Public Sub Remove(ByRef vntIndexKey As Object) Implements iNotas.Remove
        mCol.Remove(vntIndexKey)
    End Sub

    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        mCol = New Collection
    End Sub

    ''' <summary>
    ''' Creates mCol first, so all other members can rely on it existing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        mCol = Nothing
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
End Class
