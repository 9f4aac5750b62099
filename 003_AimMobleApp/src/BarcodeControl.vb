' Wraps one Symbol Barcode2 scanner held in a single private field that every method checks for
' Nothing first. InitBarcode builds and configures it from the first supported device. Callers
' then attach scan and status handlers, call StartScan to arm a read and StopScan to cancel it,
' and call TermBarcode to cancel and release the device. Library errors are shown in a message box
' rather than rethrown.
Imports Symbol.Barcode2

Public Class BarcodeControl
    Private myBarcode2 As Symbol.Barcode2.Barcode2 = Nothing

#Region "Init/Term"
    ''' <summary>
    ''' Returns False both when an instance already exists and when setup fails.
    ''' </summary>
    Public Function InitBarcode() As Boolean
        If Not (myBarcode2 Is Nothing) Then
            Return False
        End If

        ' Set only after the last configuration step, so the Finally block can tell a finished
        ' setup from a partial one.
        Dim initialized As Boolean = False
        Try
            ' Get an instance of the Default device (usually Imager / Laser).
            Dim oDevice As Symbol.Barcode2.Device = Symbol.Barcode2.Devices.SupportedDevices(0)
            If oDevice Is Nothing Then
                Return False
            End If

            ' Create an instance of the class.
            myBarcode2 = New Symbol.Barcode2.Barcode2(oDevice)

            ' Specify Barcode Options.
            Select Case myBarcode2.Config.Reader.ReaderType
                Case READER_TYPES.READER_TYPE_IMAGER
                    myBarcode2.Config.Reader.ReaderSpecific.ImagerSpecific.AimType = AIM_TYPE.AIM_TYPE_TRIGGER
                Case READER_TYPES.READER_TYPE_LASER
                    myBarcode2.Config.Reader.ReaderSpecific.LaserSpecific.AimType = AIM_TYPE.AIM_TYPE_TRIGGER
            End Select
            ' Only imager and laser readers get trigger aiming; other reader types keep their
            ' defaults. Set applies the changed reader settings to the device.
            myBarcode2.Config.Reader.Set()
            initialized = True
        Catch ex As Symbol.Barcode2.OperationFailureException
            MessageBox.Show("Init Barcode" + ControlChars.Lf + "Operation Failure" + ControlChars.Lf + _
                            ex.Message + ControlChars.Lf + "Result = " + ex.Result.ToString())
            ' Each Return here still runs the Finally block.
            Return False
        Catch ex As Symbol.Barcode2.InvalidRequestException
            MessageBox.Show("Init Barcode" + ControlChars.Lf + "Invalid Request" + ControlChars.Lf + ex.Message)
            Return False
        Catch ex As Symbol.Barcode2.InvalidIndexerException
            MessageBox.Show("Init Barcode" + ControlChars.Lf + "Invalid Indexer" + ControlChars.Lf + ex.Message)
            Return False
        Finally
            ' Runs on every exit, uncaught exceptions included. The field is cleared before
            ' Dispose so it never holds a disposed instance and InitBarcode can start over.
            If Not initialized AndAlso Not (myBarcode2 Is Nothing) Then
                Dim failedBarcode As Symbol.Barcode2.Barcode2 = myBarcode2
                myBarcode2 = Nothing
                failedBarcode.Dispose()
            End If
        End Try

        Return True
    End Function

    Public Sub TermBarcode()
        If Not (myBarcode2 Is Nothing) Then
            Try
                ' Cancels any pending read before release; StopScan reports its own errors, so
                ' Dispose still runs if cancelling fails.
                StopScan()
                myBarcode2.Dispose()
                myBarcode2 = Nothing
            Catch ex As Symbol.Barcode2.OperationFailureException
                MessageBox.Show("Term Barcode" + ControlChars.Lf + "Operation Failure" + ControlChars.Lf + ex.Message + _
                                ControlChars.Lf + "Result = " + ex.Result.ToString())
            Catch ex As Symbol.Barcode2.InvalidRequestException
                MessageBox.Show("Term Barcode" + ControlChars.Lf + "Invalid Request" + ControlChars.Lf + ex.Message)
            Catch ex As Symbol.Barcode2.InvalidIndexerException
                MessageBox.Show("Term Barcode" + ControlChars.Lf + "Invalid Indexer" + ControlChars.Lf + ex.Message)
            End Try
        End If
    End Sub
#End Region

#Region " Start/Stop Scan "
    ''' <summary>
    ''' True selects the software trigger and False the hardware trigger. The soft mode is written
    ''' only when it differs, while the hard mode is always written. Does nothing before
    ''' InitBarcode.
    ''' </summary>
    Public Sub StartScan(ByVal TriggerSoftAlways As Boolean)
        If Not (myBarcode2 Is Nothing) Then
            Try
                If (TriggerSoftAlways) Then
                    If myBarcode2.Config.TriggerMode <> TRIGGERMODES.TRIGGER_MODE_SOFT_ALWAYS Then
                        myBarcode2.Config.TriggerMode = TRIGGERMODES.TRIGGER_MODE_SOFT_ALWAYS
                    End If
                Else
                    myBarcode2.Config.TriggerMode = TRIGGERMODES.TRIGGER_MODE_HARD
                End If

                myBarcode2.Config.ScanDataSize = 7905
                ' Scanned data arrives later through handlers attached with AttachScanNotify, not
                ' as a return value.
                myBarcode2.Scan(5000)
            Catch ex As Symbol.Exceptions.OperationFailureException
                ' These handlers catch the Symbol.Exceptions types, so the numeric Result is cast
                ' to Barcode2.Results to print its name.
                MessageBox.Show("Start Scan" + ControlChars.Lf + "OperationFailure" + ControlChars.Lf + ex.Message + ControlChars.Lf + "Result = " + CType(ex.Result, Symbol.Barcode2.Results).ToString())
            Catch ex As Symbol.Exceptions.InvalidRequestException
                MessageBox.Show("Start Scan" + ControlChars.Lf + "Invalid Request" + ControlChars.Lf + ex.Message)
            Catch ex As Symbol.Exceptions.InvalidIndexerException
                MessageBox.Show("Start Scan" + ControlChars.Lf + "Invalid Indexer" + ControlChars.Lf + ex.Message)
            End Try
        End If
    End Sub

    Public Sub StopScan()
        If Not (myBarcode2 Is Nothing) Then
            Try
                myBarcode2.ScanCancel()
            Catch ex As Symbol.Barcode2.OperationFailureException
                MessageBox.Show("Stop Scan" + ControlChars.Lf + "Operation Failure" + ControlChars.Lf + ex.Message + ControlChars.Lf + "Result = " + ex.Result.ToString())
            Catch ex As Symbol.Barcode2.InvalidRequestException
                MessageBox.Show("Stop Scan" + ControlChars.Lf + "Invalid Request" + ControlChars.Lf + ex.Message)
            Catch ex As Symbol.Barcode2.InvalidIndexerException
                MessageBox.Show("Stop Scan" + ControlChars.Lf + "Invalid Indexer" + ControlChars.Lf + ex.Message)
            End Try
        End If
    End Sub
#End Region

    Public ReadOnly Property Barcode2() As Symbol.Barcode2.Barcode2
        Get
            ' Nothing before InitBarcode or after TermBarcode.
            Return (myBarcode2)
        End Get
    End Property

#Region " Attach/Detach Handlers "
    ''' <summary>
    ''' Skipped when no instance exists, so handlers must be attached after InitBarcode and again
    ''' after each TermBarcode/InitBarcode cycle, since the new instance starts with none.
    ''' </summary>
    Public Sub AttachScanNotify(ByVal ScanNotifyHandler As Symbol.Barcode2.Barcode2.OnScanHandler)
        If Not (myBarcode2 Is Nothing) Then
            AddHandler myBarcode2.OnScan, ScanNotifyHandler
        End If
    End Sub

    ''' <summary>
    ''' Pass the same delegate given to the Attach call so RemoveHandler can find it.
    ''' </summary>
    Public Sub DetachScanNotify(ByVal ScanNotifyHandler As Symbol.Barcode2.Barcode2.OnScanHandler)
        If Not (myBarcode2 Is Nothing) Then
            RemoveHandler myBarcode2.OnScan, ScanNotifyHandler
        End If
    End Sub

    Public Sub AttachStatusNotify(ByVal StatusNotifyHandler As Symbol.Barcode2.Barcode2.OnStatusHandler)
        If Not (myBarcode2 Is Nothing) Then
            AddHandler myBarcode2.OnStatus, StatusNotifyHandler
        End If
    End Sub

    Public Sub DetachStatusNotify(ByVal StatusNotifyHandler As Symbol.Barcode2.Barcode2.OnStatusHandler)
        If Not (myBarcode2 Is Nothing) Then
            RemoveHandler myBarcode2.OnStatus, StatusNotifyHandler
        End If
    End Sub
#End Region

End Class
