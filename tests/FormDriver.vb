Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Drives a form as a person would under Xvfb: pumps its messages, finds its controls by name, and
''' answers the message boxes it opens (recording their text) so no test waits on a modal dialog.
''' </summary>
Public NotInheritable Class FormDriver
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Private WithEvents mCloser As New Timer() With {.Interval = 100}

    Public Sub New()
        mCloser.Start()
    End Sub

    ''' <summary>Puts the shipped settings file where the program reads it (under MONO_IOMAP=all).</summary>
    Public Shared Sub PlaceSettings(Optional ByVal Edit As Func(Of String, String) = Nothing)
        Dim Dir As String = Path.GetDirectoryName(GetType(FormDriver).Assembly.Location)
        While Not File.Exists(Path.Combine(Dir, "stubs", "AimMobleApp.config"))
            Dir = Path.GetDirectoryName(Dir)
        End While
        Directory.CreateDirectory("/Application/AimMobleApp")
        Dim Text As String = File.ReadAllText(Path.Combine(Dir, "stubs", "AimMobleApp.config"))
        File.WriteAllText("/Application/AimMobleApp/AimMobleApp.config", If(Edit Is Nothing, Text, Edit(Text)))
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal Form As Form, ByVal Name As String) As T
        Return DirectCast(Form.Controls.Find(Name, True).Single(), T)
    End Function

    ''' <summary>Pumps messages until the condition holds; False when the time runs out.</summary>
    Public Shared Function PumpUntil(ByVal Condition As Func(Of Boolean), Optional ByVal TimeoutMs As Integer = 10000) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        While Watch.ElapsedMilliseconds < TimeoutMs
            Application.DoEvents()
            If Condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return Condition()
    End Function

    Private Sub mCloser_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mCloser.Tick
        For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Open.GetType().Name = "MessageBoxForm" Then
                Dim Label As FieldInfoText = New FieldInfoText(Open)
                SyncLock Messages
                    Messages.Add(Label.Text)
                End SyncLock
                Open.DialogResult = Answer
                Open.Close()
            End If
        Next
    End Sub

    ''' <summary>The text a message box shows.</summary>
    Private Class FieldInfoText
        Public ReadOnly Text As String
        Public Sub New(ByVal Box As Form)
            Dim Field = Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Text = If(Field Is Nothing, Box.Text, CStr(Field.GetValue(Box)))
        End Sub
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        mCloser.Dispose()
    End Sub
End Class

''' <summary>Standard input for the scanner stand-in: each Scan is one line it reads.</summary>
Public Class ScanInput
    Inherits TextReader

    Private ReadOnly mLines As New Concurrent.BlockingCollection(Of String)

    Public Sub Scan(ByVal Code As String)
        mLines.Add(Code)
    End Sub

    Public Overrides Function ReadLine() As String
        Return mLines.Take()
    End Function
End Class
