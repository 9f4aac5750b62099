''' <summary>
''' Collects the distinct unique IDs seen for one AIM part number, storing each ID as both key and
''' value of a sorted list so lookups and ordering come from the key. The tag constructor records
''' the part number and its first ID; TryToAddUnique adds further IDs and raises the
''' Duplicate_SerialNbr flag on a repeat.
''' </summary>
Public Class clsAIMParts
    Private Const clsName As String = "clsAIMParts"
    Public AimPartNbr As String
    Public lstAimUniqueTag As Generic.SortedList(Of ULong, ULong)
    ''' <summary>
    ''' Once set True by a repeated ID, it is never reset in this class.
    ''' </summary>
    Public Duplicate_SerialNbr As Boolean = False

    Public Sub New()
        If lstAimUniqueTag Is Nothing Then
            lstAimUniqueTag = New Generic.SortedList(Of ULong, ULong)
        End If
    End Sub

    Public Sub New(ByVal AimTag As RenleTro.GalaxyTRACK.AIM.AIM128)
        AimPartNbr = AimTag.PartNumber
        If lstAimUniqueTag Is Nothing Then
            lstAimUniqueTag = New Generic.SortedList(Of ULong, ULong)
        End If

        ' Both branches add the tag's ID to the new, empty list.
        If lstAimUniqueTag.Count = 0 Then
            lstAimUniqueTag.Add(AimTag.UniqueId, AimTag.UniqueId)
        Else
            If Not TagKeyExists(AimTag.UniqueId) Then
                lstAimUniqueTag.Add(AimTag.UniqueId, AimTag.UniqueId)
            End If
        End If

    End Sub

    Public Function TryToAddUnique(ByVal UniqueVal As ULong) As Boolean
        Dim blnResult As Boolean = False
        Try
            If Not TagKeyExists(UniqueVal) Then
                lstAimUniqueTag.Add(UniqueVal, UniqueVal)
                blnResult = True
            Else
                Duplicate_SerialNbr = True
            End If

        Catch ex As Exception
            ' Failures are logged and reported as False, the same as a duplicate but without
            ' setting the flag.
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, "Error in {0}.{1}() = {2}", clsName, "TryToAddUnique", ex.ToString)
        End Try

        Return blnResult
    End Function

    Private Function TagKeyExists(ByVal ThisUniqueID As ULong) As Boolean
        Dim blnResult As Boolean = False
        Try
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Debug, "ThisUniqueID{0}", ThisUniqueID.ToString)
            If lstAimUniqueTag.ContainsKey(ThisUniqueID) Then
                blnResult = True
            End If
        Catch ex As Exception
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Error, "Error in {0}.{1}() = {2}", clsName, "TagKeyExists", ex.ToString)
        End Try

        Return blnResult
    End Function


End Class
