' Stand-in for the handheld's barcode scanner SDK (Symbol.Barcode2 and Symbol.Exceptions): only the
' members the program calls. The device is the program's standard input: each line read there is
' one scan, delivered through OnScan on the thread that armed the scanner with Scan(); a Scan whose
' timeout passes first delivers E_SCN_READTIMEOUT, and ScanCancel disarms.
Imports System.Threading

Namespace Exceptions
    Public Class OperationFailureException
        Inherits Exception
        Public ReadOnly Property Result As Integer

        Public Sub New(ByVal Message As String, ByVal Result As Integer)
            MyBase.New(Message)
            Me.Result = Result
        End Sub
    End Class

    Public Class InvalidRequestException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class InvalidIndexerException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Namespace

Namespace Barcode2
    Public Enum Results
        SUCCESS = 0
        CANCELED = 1
        E_SCN_READTIMEOUT = 2
        E_SCN_DEVICEFAILURE = 3
        E_SCN_READINCOMPATIBLE = 4
    End Enum

    Public Enum TRIGGERMODES
        TRIGGER_MODE_HARD = 0
        TRIGGER_MODE_SOFT_ALWAYS = 1
    End Enum

    Public Enum READER_TYPES
        READER_TYPE_IMAGER = 0
        READER_TYPE_LASER = 1
    End Enum

    Public Enum AIM_TYPE
        AIM_TYPE_TRIGGER = 0
    End Enum

    Public Class OperationFailureException
        Inherits Exceptions.OperationFailureException
        Public Shadows ReadOnly Property Result As Results

        Public Sub New(ByVal Message As String, ByVal Result As Results)
            MyBase.New(Message, Result)
            Me.Result = Result
        End Sub
    End Class

    Public Class InvalidRequestException
        Inherits Exceptions.InvalidRequestException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class InvalidIndexerException
        Inherits Exceptions.InvalidIndexerException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class Device
    End Class

    Public NotInheritable Class Devices
        ''' <summary>
        ''' The array here holds one Device no matter what hardware is present; in the Symbol SDK,
        ''' SupportedDevices lists the scanners actually found on the handheld.
        ''' </summary>
        Public Shared ReadOnly SupportedDevices As Device() = {New Device()}
    End Class

    Public Class ScanData
        Public ReadOnly Property Result As Results
        Public ReadOnly Property Text As String

        Friend Sub New(ByVal Result As Results, ByVal Text As String)
            Me.Result = Result
            Me.Text = Text
        End Sub
    End Class

    Public Class ScanDataCollection
        Private ReadOnly mFirst As ScanData

        Friend Sub New(ByVal First As ScanData)
            mFirst = First
        End Sub

        Public Function GetFirst() As ScanData
            Return mFirst
        End Function
    End Class

    Public Class StatusData
    End Class

    Public Class AimSpecific
        Public AimType As AIM_TYPE
    End Class

    Public Class ReaderSpecificConfig
        Public ReadOnly ImagerSpecific As New AimSpecific()
        Public ReadOnly LaserSpecific As New AimSpecific()
    End Class

    Public Class ReaderConfig
        Public ReadOnly ReaderType As READER_TYPES = READER_TYPES.READER_TYPE_IMAGER
        Public ReadOnly ReaderSpecific As New ReaderSpecificConfig()

        ''' <summary>
        ''' Set has an empty body here, so changes made under Reader reach nothing; in the Symbol
        ''' SDK, Set writes the reader configuration to the scanner.
        ''' </summary>
        Public Sub [Set]()
        End Sub
    End Class

    Public Class ScannerConfig
        Public ReadOnly Reader As New ReaderConfig()
        Public TriggerMode As TRIGGERMODES = TRIGGERMODES.TRIGGER_MODE_HARD
        Public ScanDataSize As Integer
    End Class

    Public Class Barcode2
        Implements IDisposable

        Public Delegate Sub OnScanHandler(ByVal ScanDataCollection As ScanDataCollection)
        Public Delegate Sub OnStatusHandler(ByVal StatusData As StatusData)
        Public Event OnScan As OnScanHandler
        Public Event OnStatus As OnStatusHandler

        Public ReadOnly Config As New ScannerConfig()

        Private ReadOnly mLock As New Object()
        Private ReadOnly mLines As New Queue(Of String)()
        Private mEnabled As Boolean = True
        Private mArmed As Boolean = False
        Private mArmedContext As SynchronizationContext
        Private mTimeout As Timer

        Public Sub New(ByVal Device As Device)
            Dim Input As IO.TextReader = Console.In
            Dim Reader As New Thread(Sub() ReadScans(Input)) With {.IsBackground = True, .Name = "Barcode2 input"}
            Reader.Start()
        End Sub

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return mEnabled
            End Get
        End Property

        ''' <summary>Arms the scanner for one scan; the timeout is in milliseconds.</summary>
        Public Sub Scan(ByVal Timeout As Integer)
            SyncLock mLock
                If Not mEnabled Then Throw New InvalidRequestException("Scanner is disposed")
                mArmed = True
                mArmedContext = SynchronizationContext.Current
                If mTimeout IsNot Nothing Then mTimeout.Dispose()
                mTimeout = New Timer(AddressOf TimeoutExpired, mTimeout, Timeout, System.Threading.Timeout.Infinite)
                Deliver()
            End SyncLock
        End Sub

        Public Sub ScanCancel()
            SyncLock mLock
                Disarm()
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock mLock
                Disarm()
                mEnabled = False
            End SyncLock
        End Sub

        Private Sub ReadScans(ByVal Input As IO.TextReader)
            Do
                Dim Line As String = Input.ReadLine()
                If Line Is Nothing Then Exit Do
                SyncLock mLock
                    mLines.Enqueue(Line.Trim())
                    Deliver()
                End SyncLock
            Loop
        End Sub

        Private Sub TimeoutExpired(ByVal State As Object)
            SyncLock mLock
                If mArmed Then Raise(New ScanData(Results.E_SCN_READTIMEOUT, String.Empty))
            End SyncLock
        End Sub

        ''' <summary>Hands the oldest waiting line to an armed scanner.</summary>
        Private Sub Deliver()
            If mArmed AndAlso mLines.Count > 0 Then Raise(New ScanData(Results.SUCCESS, mLines.Dequeue()))
        End Sub

        Private Sub Raise(ByVal Data As ScanData)
            Dim Context As SynchronizationContext = mArmedContext
            Disarm()
            Dim Notify As SendOrPostCallback = Sub(s) RaiseEvent OnScan(New ScanDataCollection(Data))
            If Context IsNot Nothing Then Context.Post(Notify, Nothing) Else Notify(Nothing)
        End Sub

        Private Sub Disarm()
            mArmed = False
            If mTimeout IsNot Nothing Then mTimeout.Dispose()
            mTimeout = Nothing
        End Sub
    End Class
End Namespace
