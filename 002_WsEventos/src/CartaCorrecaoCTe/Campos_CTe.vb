' Keeps a growable, ordered list of Campos_CTeX records, each holding four string fields. Add
' creates an empty record, appends it and hands it back for the caller to fill, while Item, Count,
' Remove and For Each read or trim the same list. The inner Collection is created in the
' constructor, so every member can assume it exists.
Namespace CartaCorrecaoCTe
Public Class Campos_CTe
    Implements System.Collections.IEnumerable
    '    '   local variable to hold collection
    Private mCol As Collection

    ''' <summary>
    ''' Add takes no arguments and stores no key, so records can later be reached only by position.
    ''' The caller fills the returned object, which is the same instance held in the list.
    ''' </summary>
    Public Function Add() As Campos_CTeX
        Dim objNewMember As Campos_CTeX
        objNewMember = New Campos_CTeX
        mCol.Add(objNewMember)
        'return the object created
        Add = objNewMember
        ' Clearing the local has no effect on the result, which was already assigned to Add.
        objNewMember = Nothing
    End Function

    ''' <summary>
    ''' The underlying Collection is 1-based, so Item(1) is the first record added. Since Add never
    ''' stores keys, a position of 0 or above Count throws, and so does a string key.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As Campos_CTeX
        Get
            Item = mCol.Item(vntIndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count()
        End Get
    End Property

    ''' <summary>
    ''' Positions of later records shift down by one after a removal, so a loop that removes by
    ''' index should run from Count down to 1.
    ''' </summary>
    Public Sub Remove(ByRef vntIndexKey As Object)
        mCol.Remove(vntIndexKey)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator()
    End Function

    Private Sub Class_Initialize_Renamed()
        '    'creates the collection when this class is created
        mCol = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        '    'destroys collection when this class is terminated
        mCol = Nothing
    End Sub

    '    Destructor
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
End Class
''' <summary>
''' Plain holder for one record; each of the four properties stays Nothing until the caller sets it.
''' </summary>
Public Class Campos_CTeX
#Region "Metodos GET / SET"
    Private mvarGrupo As String
    Property Grupo() As String
        Get
            Grupo = mvarGrupo
        End Get
        Set(ByVal value As String)
            mvarGrupo = value
        End Set
    End Property

    Private mvarCampo As String
    Property Campo() As String
        Get
            Campo = mvarCampo
        End Get
        Set(ByVal value As String)
            mvarCampo = value
        End Set
    End Property

    Private mvarnItem As String
    Property nItem() As String
        Get
            nItem = mvarnItem
        End Get
        Set(ByVal value As String)
            mvarnItem = value
        End Set
    End Property

    Private mvarValor As String
    Property Valor() As String
        Get
            Valor = mvarValor
        End Get
        Set(ByVal value As String)
            mvarValor = value
        End Set
    End Property
#End Region


End Class
End Namespace
