Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Reflection


Namespace Callback
''' <summary>
''' Runs a thread that blocks in ReadCallback_n for each native callback and invokes the public
''' method of the same name on MyModule by reflection. Subclasses supply the native entry points.
''' </summary>
Public MustInherit Class Processor
    Implements IDisposable
    ' Gets and invokes the next message

    Private Const MaxCallbackName As Integer = 256 'DalbeBex: Increased to 256
    ' Riff on Windows messages
    Private Const MARSHAL_QUITSTRING As String = "Marshal_Quit"

    'Pointer to the module that implements all the ModuleNameXXX
    Protected MyModule As Object

    'Marshal Callback Thread
    Private MyThread As New Thread(AddressOf Process)
    Private disposedValue As Boolean = False

    Public MustOverride Sub ReadCallback_n(ByVal Name As StringBuilder, ByRef Params As IntPtr, ByRef ParamTypes As IntPtr, ByRef ParamCount As Integer)
    Public MustOverride Sub MarshalInit_n()
    Public MustOverride Sub ExitCallback_n()

    ' Standard constructor. I'd like to use another constructor which
    ' take the ptr to the module that contains the methods we shall call
    ' back on.
    Public Sub New()
        ' MyModule must be set before the thread starts, because Process resolves every callback
        ' against it.
        MyModule = Me
        ' Kick off the marshalling.
        MarshalInit_n()
        MyThread.Start()
    End Sub

    Public Sub New(ByVal TheModule As Object)
        MyModule = TheModule
        ' Kick off the marshalling.
        MarshalInit_n()
        MyThread.Start()
    End Sub

    ' Get next callback and invoke it
    Private Sub Process()
        ' The buffer is sized to MaxCallbackName characters before the first read, so the native
        ' side has room to write a name.
        Dim CallbackName As New StringBuilder(MaxCallbackName)
        Dim ParamCount As Integer
        Dim Params As IntPtr = New IntPtr
        Dim ParamTypes As IntPtr = New IntPtr

        ' Build our String Buffer
        CallbackName.Length = MaxCallbackName

        ' Initialize methods and resume
        Do
            ReadCallback_n(CallbackName, Params, ParamTypes, ParamCount)

            ' The thread ends only on this name. Every other name is dispatched.
            If CallbackName.ToString = MARSHAL_QUITSTRING Then
                'This is the last message we will process, time to shut down...
                Exit Do
            End If

            InvokeMethods(CallbackName.ToString, Params, ParamTypes, ParamCount)

        Loop
    End Sub

    Public Sub Quit()
        ExitCallback_n()
    End Sub

    Private Sub InvokeMethods(ByVal TheName As String, ByVal TheParams As IntPtr, ByVal TheParamTypes As IntPtr, ByVal TheParamCount As Integer)
        Dim TheMI As MethodInfo

        Dim ThePTD As New ParamTypeResolver(TheParams, TheParamTypes, TheParamCount)

        ' The name must match a public method on MyModule, and that method's parameters must match
        ' what GetParameters yields.
        TheMI = CType(MyModule.GetType.GetMethod(TheName), MethodInfo)

        Dim TheParameters() As Object = ThePTD.GetParameters()
        TheMI.Invoke(MyModule, TheParameters)
    End Sub

    ' Dispose pattern as described in http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpgenref/htm/cpconusingfinalizerto%20free%20resour
    ' ces.asp
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes ExitCallback_n run once, even if Dispose is called again.
        If Not disposedValue Then
            If disposing Then
            End If

            ExitCallback_n()
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub



End Class

''' <summary>
''' Decodes a packed native argument buffer. ParamTypes holds one type byte per argument and Params
''' holds the values. Both cursors advance as values are read, so an instance decodes one buffer
''' once.
''' </summary>
Public Class ParamTypeResolver
    'This class takes T1, T2 and C as a parameter to its constructor
    'The class can then return an array of variants to paramitrize the callback

    Private Params As IntPtr
    Private ParamTypes As IntPtr
    Private ParamTypesIndex As Integer = 0
    Private ParamCount As Integer = 0

    Public Sub New(ByVal TheParams As IntPtr, ByVal TheParamTypes As IntPtr, ByVal TheParamCount As Integer)
        Params = TheParams
        ParamTypes = TheParamTypes
        ParamCount = TheParamCount
    End Sub

    Public Function GetParameters() As Object()


        Dim ThisParamType As Byte
        ' A ParamCount of 0 gives an empty array.
        Dim TheParameters(ParamCount - 1) As Object
        Dim ParamIndex As Integer


        For ParamIndex = 0 To ParamCount - 1
            ThisParamType = Marshal.ReadByte(ParamTypes, ParamTypesIndex)
            ParamTypesIndex += 1
            Select Case ThisParamType
                Case 1 'VT_BYREF
                    'Get paramter address and add it
                    'Get next 4 bytes
                    Dim Pad As Integer = 4 - CInt(Params.ToInt64 Mod 4)
                    ' Example: an address ending in 6 gives Pad = 4 - 2 = 2, so reading starts at
                    ' 8. An already aligned address gives Pad 4 and no move.
                    If Pad <> 4 Then
                        Params = AddPtr(Params, Pad)
                    End If
                    TheParameters(ParamIndex) = New IntPtr(Marshal.ReadInt32(Params))
                    Params = AddPtr(Params, 4)
                Case 2 'VT_UI1
                    'Boolean
                    TheParameters(ParamIndex) = Marshal.ReadByte(Params)
                    Params = AddPtr(Params, 1)
                Case 3 'VT_I2
                    'integer 16-bit
                    'Need to be 32-bit aligned
                    Dim Pad As Integer = 4 - CInt(Params.ToInt64 Mod 4)
                    If Pad <> 4 Then
                        Params = AddPtr(Params, Pad)
                    End If
                    TheParameters(ParamIndex) = Marshal.ReadInt16(Params)
                    Params = AddPtr(Params, 2)
                Case 4 'VT_I4
                    'Integer
                    'Need to be 32-bit aligned
                    Dim Pad As Integer = 4 - CInt(Params.ToInt64 Mod 4)
                    If Pad <> 4 Then
                        Params = AddPtr(Params, Pad)
                    End If
                    TheParameters(ParamIndex) = Marshal.ReadInt32(Params)
                    Params = AddPtr(Params, 4)
                Case 5 'VT_R4
                    'Real
                    'Need to be 32-bit aligned
                    Dim Pad As Integer = 4 - CInt(Params.ToInt64 Mod 4)
                    If Pad <> 4 Then
                        Params = AddPtr(Params, Pad)
                    End If
                    Dim T As Single()
                    ReDim T(0)
                    Marshal.Copy(Params, T, 0, 1)
                    TheParameters(ParamIndex) = T(0)
                    Params = AddPtr(Params, 4)
                Case 6 'VT_R8
                    'Double
                    'Need to be 32-bit aligned
                    Dim Pad As Integer = 4 - CInt(Params.ToInt64 Mod 4)
                    If Pad <> 4 Then
                        Params = AddPtr(Params, Pad)
                    End If
                    Dim T(0) As Double
                    Marshal.Copy(Params, T, 0, 1)
                    TheParameters(ParamIndex) = T(0)
                    ' Doubles are aligned to 4 bytes only, but they take 8.
                    Params = AddPtr(Params, 8)
                Case 7 'String
                    'Get pointer to string array and calculate length of string
                    'Marshal offset first
                    'String needs to be 16-bit aligned
                    Dim Pad As Integer = 2 - CInt(Params.ToInt64 Mod 2)
                    If Pad <> 2 Then
                        Params = AddPtr(Params, Pad)
                    End If
                    TheParameters(ParamIndex) = Marshal.PtrToStringUni(Params)
                    ' Skip the UTF-16 text plus its terminator. Example: "abc" advances (3 + 1) *
                    ' 2 = 8 bytes.
                    Params = AddPtr(Params, (CStr(TheParameters(ParamIndex)).Length + 1) * 2)
                Case 8 'Byte array
                    'Array of byte
                    'Align the param type to 32-bit
                    Dim TypeAdd As Integer
                    TypeAdd = 4 - (ParamTypesIndex Mod 4)
                    If TypeAdd <> 4 Then
                        ParamTypesIndex += TypeAdd
                    End If
                    'Read next 4 bytes to get size
                    Dim NumberOfBytes As Integer
                    ' The array length is an Int32 stored in the type stream, not in Params. The
                    ' data itself is copied from Params without alignment.
                    NumberOfBytes = Marshal.ReadInt32(ParamTypes, ParamTypesIndex)
                    ParamTypesIndex += 4
                    'Now, find out the alignment of the array pointer and get 
                    'the array into a managed array
                    Dim TempByteArray(NumberOfBytes - 1) As Byte
                    Marshal.Copy(Params, TempByteArray, 0, NumberOfBytes)
                    TheParameters(ParamIndex) = TempByteArray
                    Params = AddPtr(Params, NumberOfBytes)
                ' An unknown type leaves its slot Nothing and does not move Params.
                Case Else
                    'Unknown parameter
                    'Ignore it
            End Select
        Next ParamIndex

        Return TheParameters

    End Function



    Private Function AddPtr(ByVal pI As IntPtr, ByVal offset As Integer) As IntPtr
        ' Function to do IntPtr addition and avoid the overflow exception
        ' that can occur when using the "+" operator
        AddPtr = New IntPtr(pI.ToInt64 + offset)
    End Function

End Class
End Namespace
