Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Web

<System.Runtime.InteropServices.ProgIdAttribute("FormInput_NET.FormInput")> Public Class FormInput

    Private mvarName As String

    Private mvarContentType As String

    Private mvarValue As cFormValue

    Private mvarFile As File

    Private mvarTraceHandle As Short

    Friend Sub fSetName(ByRef Name As String)
        'fSetName - friend function to set name of form input
        'this can be called only from within this dll
        mvarName = Name
    End Sub

    Friend Sub fSetValue(ByRef Value As String)
        'fSetValue - friend function to set form input value
        'this can be called only from within this dll
        mvarValue.Add(Value)
    End Sub

    Friend Sub fSetFile(ByVal vData As Object)
        'fSetFile - friend function to set File object associated
        'with this form input
        'this can be called only from within this dll
        mvarFile = DirectCast(vData, File)
    End Sub

    Friend Sub fContentType(ByRef ContentType As String)
        'fContentType - friend function to set ContentType
        'of form input
        'this can be called only from within this dll
        mvarContentType = ContentType
    End Sub

    Friend Sub SetTrace(ByRef iTraceHandle As Short)

        'SetTrace - friend function to set mvarTraceHandle
        'to open trace file

        mvarTraceHandle = iTraceHandle

    End Sub

    Public Property File() As File
        Get
            File = mvarFile

        End Get

        Set(ByVal Value As File)
            'this should never be called, but we
            'have to create the method anyway,
            'so that callers can see that it exists,
            'through browsing
            Dim s As String
            s = "FormInput.LetFile - File is readonly for FormInput Objects."
            Err.Raise(9001, , s)
        End Set
    End Property

    Public ReadOnly Property Value() As cFormValue
        Get
            Value = mvarValue
        End Get

    End Property

    Public Property ContentType() As String
        Get
            ContentType = mvarContentType
        End Get

        Set(ByVal Value As String)
            'this should never be called, but
            'we have to create the method anyway,
            'so that callers can see the property
            'in the browse window
            Dim s As String
            s = "FormInput.LetContentType - ContentType is readonly for FormInput Objects."

            Err.Raise(9008, , s)

        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mvarName
        End Get

        Set(ByVal Value As String)
            'this should never be called, but
            'we have to create the method anyway,
            'so that callers can see the property
            'in the browse window
            Dim s As String
            s = "FormInput.LetName - Name is readonly for FormInput Objects."

            Err.Raise(9009, , s)

        End Set
    End Property

    Public Function OnStartPage(ByRef myScriptingContext As Object)
        'CheckExpire

        Expire.CheckExpire(myScriptingContext)

    End Function
    Private Sub Class_Initialize()

        Expire.CheckExpire(Nothing)
    End Sub
    Public Sub New()
        MyBase.New()

        mvarValue = New cFormValue()
        Class_Initialize()

    End Sub
End Class
