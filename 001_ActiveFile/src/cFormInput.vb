' Keeps the form inputs of a request as FormInput objects keyed by name. Reading Item with an
' unknown string key creates an empty FormInput under that name, adds it and returns it, so
' lookups by name do not fail. fExists tests for a name without adding anything.
Imports System.Runtime.InteropServices

<ProgId("cFormInput_NET.cFormInput")> _
Public Class cFormInput : Implements IEnumerable

    Private mvarFormInput As Collection

    ''' <summary>
    ''' Any error from the lookup, such as a missing key or an index out of range, yields False
    ''' without creating an entry.
    ''' </summary>
    Friend Function fExists(ByRef vIndex As Object) As Boolean
        On Error Resume Next
        Dim oFormInput As FormInput
        oFormInput = mvarFormInput.Item(vIndex)
        If Err.Number = 0 Then
            fExists = True
        Else
            fExists = False
        End If
        On Error GoTo 0
    End Function

    Public Function Add(ByRef oFormInput As FormInput, ByRef sKey As String) As Object
        mvarFormInput.Add(oFormInput, sKey)
    End Function

    Public Function Remove(ByRef vIndex As Object) As Object
        mvarFormInput.Remove(vIndex)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Count = mvarFormInput.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal vIndex As Object) As FormInput
        Get
            On Error GoTo IndexMistake
            Item = mvarFormInput.Item(vIndex)
            Exit Property
IndexMistake:   ' creates a new form input with name equal to the index and adds it as a default
            Dim oFormInput As New FormInput
            Dim iError As Integer
            Dim sSource As String
            Dim sMessage As String
            ' Only string keys get a default entry: Item("email") on an empty collection adds one
            ' FormInput named email, and Count becomes 1. A numeric index that is out of range has
            ' its error number, source and description raised again.
            If VarType(vIndex) = vbString Then
                Add(oFormInput, vIndex)
                oFormInput.fSetName(vIndex)
                Item = oFormInput
            Else
                iError = Err.Number
                sSource = Err.Source
                sMessage = Err.Description
                Err.Raise(iError, sSource, sMessage)
            End If
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mvarFormInput.GetEnumerator
    End Function

#Region "Class Events"
    Private Sub Class_Initialize()
        mvarFormInput = New Collection
        Expire.CheckExpire()
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mvarFormInput = Nothing
    End Sub
#End Region

    Public Function OnStartPage(ByRef myScriptingContext) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function
End Class
