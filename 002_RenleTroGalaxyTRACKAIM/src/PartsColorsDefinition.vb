Option Explicit On
Option Strict On

Imports System.Xml.Serialization



Public Class PartDetailRecord
   ''' <summary>
   ''' The Order values fix the element sequence XmlSerializer writes and expects.
   ''' </summary>
   <XmlElement(Order:=0)> _
   Public FromPart As String

   <XmlElement(Order:=1, IsNullable:=True)> _
   Public ToPart As String

   <XmlElement(Order:=2, IsNullable:=True)> _
   Public Description As String

   <XmlElement(Order:=3)> _
   Public ProcessCode As Integer

   <XmlElement(Order:=4)> _
   Public ColorCode As Integer

   <XmlElement(Order:=5)> _
   Public Status As Integer

   <XmlElement(Order:=6)> _
   Public Timestamp As Date

   <XmlElement(Order:=7, IsNullable:=True)> _
   Public Image As Drawing.Image

   ''' <summary>
   ''' Sets the Image from the byte array. If the array is Nothing or empty, the Image is cleared.
   ''' </summary>
   ''' <param name="img">byte array containing bmp data</param>
   Public Sub SetImageFromByteArray(ByVal img As Byte())
      ' Cleared first, so Nothing, empty or unreadable data leave no image. Unreadable data
      ' makes the Bitmap constructor throw.
      Image = Nothing

      If Not img Is Nothing Then
         If img.Length = 0 Then
            Return
         End If

         Using ms As New IO.MemoryStream(img)
            Using bmp As New Drawing.Bitmap(CType(ms, IO.Stream))
               ' The copy does not depend on the stream, which is closed at the end of the Using
               ' block.
               Image = New Drawing.Bitmap(bmp)
            End Using
         End Using
      End If
   End Sub

   Public Overrides Function ToString() As String
      ' For example, FromPart A1, ToPart B2 and Description Panel give "A1 - B2 : Panel".
      Return String.Format("{0} - {1} : {2}", Me.FromPart, Me.ToPart, Me.Description)
   End Function
End Class

Public Class ProcessCodesRecord
   <XmlElement(Order:=0)> _
   Public ProcessCode As Integer

   <XmlElement(Order:=1, IsNullable:=True)> _
   Public ProcessDesc As String

   <XmlElement(Order:=2, IsNullable:=True)> _
   Public ProcessShortDesc As String

   Public Overrides Function ToString() As String
      Return String.Format("{0} - {1} : {2}", Me.ProcessCode, Me.ProcessDesc, Me.ProcessShortDesc)
   End Function

End Class

Public Class ColorsRecord
   <XmlElement(Order:=0)> _
   Public ColorCode As Integer

   <XmlElement(Order:=1, IsNullable:=True)> _
   Public ColorDesc As String

   <XmlElement(Order:=2, IsNullable:=True)> _
   Public ColorShortDesc As String

   Public Overrides Function ToString() As String
      Return String.Format("{0} - {1} : {2}", Me.ColorCode, Me.ColorDesc, Me.ColorShortDesc)
   End Function

End Class
