' Holds the device's persistent settings in memory and stores them as a flat XML file named after
' the assembly, in the folder given by My.Application.PersistentAppDataDirectory. One shared
' instance, reached as My.Settings, starts with built-in field values, and callers must call Load
' to replace them with the file's contents. The license, antenna and two power settings rewrite
' the whole file as soon as they change, while the host, plant, station and logging settings reach
' disk only on an explicit Save. Save writes a temporary file first and replaces the config only
' once that write succeeded. ParseSettings falls back to defaults when elements are missing or
' malformed.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml

Namespace My
    ' Dynamically generate an XML settings file.
    ' This file lives in the "Application" subdirectory of the exe.
    ' Don't go nullable unless you're using SQL Server.
    <CLSCompliant(False)> _
    Friend Class AppSettings


        ' Defaults
        Public Const DefaultLicenseKey As String = Nothing
        Public Const DefaultEnabledAntennas As String = "XX" '"XX" = No Motorola Antennas enabled for SSI RFID
        Public Const DefaultInitInventoryTxPower_dBm As Double = 28
        Public Const DefaultInitTxPower_dBm As Double = 18


        ' Storage
        Private mDirectory As String
        Private mPath As String
        Private mAppNamespace As String
        ''' <summary>
        ''' Nothing in this class changes this flag, so each of the four auto-saving setters writes
        ''' the file whenever its value changes.
        ''' </summary>
        Private mAutoSave As Boolean = True

        Private mLicenseKey As String = DefaultLicenseKey
        Private mEnabledAntennas As String = DefaultEnabledAntennas
        Private mInventoryTxPower_dBm As Double = DefaultInitInventoryTxPower_dBm
        Private mInitTxPower_dBm As Double = DefaultInitTxPower_dBm
        Private mInstalledResourceCode As String = "please"

        Private mHostDBConnectionString As String = "Data Source=server01;Initial Catalog=AIM_GalaxyTRACK;User Id=appuser;Password=<password>"
        Private mHostIPAdrs As String = "192.168.0.50"
        Private mHostPort As Int32 = 14221

        Private mPlantCode As Byte = 1
        Private mStationID As Byte = 2

        Private mVerboseLogging As Boolean = True

        Private mSettingsUpgraded As Boolean = False


        ' Contructor
        Public Sub New()
            ' The XML root element is named after this class's namespace, so renaming the
            ' namespace makes existing files unreadable and parsing falls back to defaults.
            mAppNamespace = Me.GetType.Namespace
            mDirectory = My.Application.PersistentAppDataDirectory
            ' With an assembly named Foo this gives \Application\Foo\Foo.config.
            mPath = IO.Path.Combine(mDirectory, My.Application.Info.AssemblyName & ".config")
        End Sub

        ' Definition
        Public Shared ReadOnly Property [Default]() As AppSettings
            Get
                Return mDefaultInstance
            End Get
        End Property
        ''' <summary>
        ''' Created when the class is first used; construction only sets the paths and does not read
        ''' the file.
        ''' </summary>
        Private Shared mDefaultInstance As New AppSettings

        ' Properties
        Public ReadOnly Property AppNamespace() As String
            Get
                Return Me.mAppNamespace
            End Get
        End Property

        ''' <summary>
        ''' Returns the directory location of Configuration file.
        ''' </summary>
        Public ReadOnly Property Directory() As String
            Get
                Return Me.mDirectory
            End Get
        End Property

        ''' <summary>
        ''' Returns the full path to the Configuration file.
        ''' </summary>
        Public ReadOnly Property Path() As String
            Get
                Return Me.mPath
            End Get
        End Property

        ''' <summary>
        '''  Hex string length = 24
        ''' </summary>
        Public Property LicenseKey() As String
            Get
                Return Me.mLicenseKey
            End Get
            Set(ByVal Value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so replacing
                ' the Nothing default with "" neither changes the field nor saves.
                If Me.mLicenseKey <> Value Then
                    Me.mLicenseKey = Value
                    If Me.mAutoSave Then Save()
                End If
            End Set
        End Property

        ''' <summary>
        '''  "XX" = No Motorola Antennas enabled for SSI RFID. "1" = Antenna1 enabled for IL0 (older) SSI RFID
        ''' </summary>
        Public Property EnabledAntennas() As String
            Get
                Return Me.mEnabledAntennas
            End Get
            Set(ByVal Value As String)
                If Me.mEnabledAntennas <> Value Then
                    Me.mEnabledAntennas = Value
                    If Me.mAutoSave Then Save()
                End If
            End Set
        End Property

        Public Property InventoryTxPower_dBm() As Double
            Get
                Return Me.mInventoryTxPower_dBm
            End Get
            Set(ByVal Value As Double)
                ' Exact Double comparison: assigning the current value again is a no-op and skips
                ' the disk write.
                If Me.mInventoryTxPower_dBm <> Value Then
                    Me.mInventoryTxPower_dBm = Value
                    If Me.mAutoSave Then Save()
                End If
            End Set
        End Property

        Public Property InitTxPower_dBm() As Double
            Get
                Return Me.mInitTxPower_dBm
            End Get
            Set(ByVal Value As Double)
                If Me.mInitTxPower_dBm <> Value Then
                    Me.mInitTxPower_dBm = Value
                    If Me.mAutoSave Then Save()
                End If
            End Set
        End Property

        Public Property InstalledResourceCode() As String
            Get
                Return Me.mInstalledResourceCode
            End Get
            Set(ByVal Value As String)
                ' Unlike the four setters above, this one and all those below only store the
                ' value, so call Save to persist them.
                Me.mInstalledResourceCode = Value
            End Set
        End Property

        Public Property HostDBConnectionString() As String
            Get
                Return Me.mHostDBConnectionString
            End Get
            Set(ByVal Value As String)
                Me.mHostDBConnectionString = Value
            End Set
        End Property

        Public Property HostIPAdrs() As String
            Get
                Return Me.mHostIPAdrs
            End Get
            Set(ByVal Value As String)
                Me.mHostIPAdrs = Value
            End Set
        End Property

        Public Property HostPort() As Int32
            Get
                Return Me.mHostPort
            End Get
            Set(ByVal Value As Int32)
                Me.mHostPort = Value
            End Set
        End Property

        Public Property PlantCode() As Byte
            Get
                Return Me.mPlantCode
            End Get
            Set(ByVal Value As Byte)
                Me.mPlantCode = Value
            End Set
        End Property

        Public Property StationId() As Byte
            Get
                Return Me.mStationID
            End Get
            Set(ByVal Value As Byte)
                Me.mStationID = Value
            End Set
        End Property

        Public Property VerboseLogging() As Boolean
            Get
                Return Me.mVerboseLogging
            End Get
            Set(ByVal Value As Boolean)
                Me.mVerboseLogging = Value
            End Set
        End Property

        Public Property SettingsUpgraded() As Boolean
            Get
                Return Me.mSettingsUpgraded
            End Get
            Set(ByVal Value As Boolean)
                Me.mSettingsUpgraded = Value
            End Set
        End Property

        ' Methods
        Public Function Save() As Boolean
            Dim TempFile As String
            Dim TempDir As String

            TempDir = IO.Path.GetTempPath
            ' GetTempFileName creates an empty file with a unique name, and that file receives the
            ' XML instead of the live config.
            TempFile = IO.Path.GetTempFileName()
            If WriteSettings(TempFile) Then
                If File.Exists(Me.mPath) Then
                    ' The old config is removed only after the new content was written
                    ' successfully. Exceptions from Delete, CreateDirectory and Move are not
                    ' caught here and reach the caller.
                    File.Delete(Me.mPath)
                End If
                ' Be sure the directory exists.
                Dim Directory As String = IO.Path.GetDirectoryName(Me.mPath)
                If Not IO.Directory.Exists(Directory) Then
                    IO.Directory.CreateDirectory(Directory)
                End If
                ' Move the temp file to the real file.
                ' Note: move also requires the file NOT to exist.
                File.Move(TempFile, Me.mPath)
                Return True
            End If
            ' When the write fails, the temporary file is discarded and False is returned, leaving
            ' the existing config unchanged.
            File.Delete(TempFile)
            Return False
        End Function

        Public Function Load() As Boolean
            ' Returns False when the file is absent or cannot be loaded as XML, and the fields
            ' then keep their current values; otherwise ParseSettings decides the result.
            Return ReadSettings(Me.mPath)
        End Function

        ' Private Methods
        Private Function WriteSettings(ByVal FilePath As String) As Boolean
            Try
                ' Any exception while creating or writing the file becomes a False result, which
                ' makes Save discard the temp file.
                Using XmlTextWriter As XmlTextWriter = New XmlTextWriter(FilePath, Encoding.UTF8)
                    XmlTextWriter.WriteStartDocument()

                    ' Each setting is a child element whose text is its value, and ParseSettings
                    ' looks up these same element names, so the names here and there must stay in
                    ' step.
                    XmlTextWriter.WriteStartElement(Me.mAppNamespace)
                    '<Needed by VDoor>
                    XmlTextWriter.WriteElementString("LicenseKey", Me.mLicenseKey)
                    XmlTextWriter.WriteElementString("EnabledAntennas", Me.mEnabledAntennas)
                    ' Doubles are written with the current culture's format and parsed the same
                    ' way in ParseSettings; for example, 28 is written as 28.
                    XmlTextWriter.WriteElementString("InventoryTxPower_dBm", Me.mInventoryTxPower_dBm.ToString)
                    XmlTextWriter.WriteElementString("InitTxPower_dBm", Me.mInitTxPower_dBm.ToString)
                    XmlTextWriter.WriteElementString("InstalledResourceCode", Me.mInstalledResourceCode)
                    '</Needed by VDoor>
                    '<Needed by PSP>
                    XmlTextWriter.WriteElementString("HostDBConnectionString", Me.mHostDBConnectionString)
                    XmlTextWriter.WriteElementString("HostIPAdrs", Me.mHostIPAdrs)
                    XmlTextWriter.WriteElementString("HostPort", Me.mHostPort.ToString)
                    XmlTextWriter.WriteElementString("PlantCode", Me.mPlantCode.ToString)
                    XmlTextWriter.WriteElementString("StationID", Me.mStationID.ToString)
                    '</Needed by PSP>
                    'For debugging purposes
                    XmlTextWriter.WriteElementString("VerboseLogging", Me.mVerboseLogging.ToString)
                    XmlTextWriter.WriteElementString("SettingsUpgraded", Me.mSettingsUpgraded.ToString)
                    XmlTextWriter.WriteEndElement()

                    XmlTextWriter.WriteEndDocument()
                    XmlTextWriter.Close()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Function ReadSettings(ByVal FileName As String) As Boolean
            ' A missing file leaves every field untouched, so the built-in defaults stay in effect
            ' and the caller sees False.
            If Not File.Exists(FileName) Then Return False
            Try
                Dim XmlDoc As New XmlDocument()
                ' With no resolver, loading does not fetch any external DTDs or entities the
                ' document references.
                XmlDoc.XmlResolver = Nothing
                XmlDoc.Load(FileName)
                Return ParseSettings(XmlDoc)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Function ParseSettings(ByVal XmlDoc As System.Xml.XmlDocument) As Boolean
            Try
                ' Item returns the root's child element with this name. If the root has another
                ' name, the result is Nothing, the first lookup below throws, and the inner Catch
                ' handles it.
                Dim XmlElement As XmlElement = XmlDoc.Item(Me.mAppNamespace)

                ' Be optimistic.
                Try
                    ' Needed by VDoor
                    Me.mLicenseKey = XmlElement("LicenseKey").InnerText
                    Me.mEnabledAntennas = XmlElement("EnabledAntennas").InnerText
                    ' A missing element makes the indexer return Nothing so that InnerText throws,
                    ' and a malformed number throws from Parse; either one stops the sequence at
                    ' that field.
                    Me.mInventoryTxPower_dBm = Double.Parse(XmlElement("InventoryTxPower_dBm").InnerText)
                    Me.mInitTxPower_dBm = Double.Parse(XmlElement("InitTxPower_dBm").InnerText)
                    Me.mInstalledResourceCode = XmlElement("InstalledResourceCode").InnerText
                    ' Needed by PSP
                    Me.mHostDBConnectionString = XmlElement("HostDBConnectionString").InnerText
                    Me.mHostIPAdrs = XmlElement("HostIPAdrs").InnerText
                    ' Int32.Parse and Byte.Parse throw on out-of-range text; for example, a
                    ' PlantCode of 300 throws OverflowException and lands in the Catch.
                    Me.mHostPort = Int32.Parse(XmlElement("HostPort").InnerText)
                    Me.mPlantCode = Byte.Parse(XmlElement("PlantCode").InnerText)
                    Me.mStationID = Byte.Parse(XmlElement("StationID").InnerText)
                    ' For Debugging
                    Me.mVerboseLogging = Boolean.Parse(XmlElement("VerboseLogging").InnerText)
                    Me.mSettingsUpgraded = Boolean.Parse(XmlElement("SettingsUpgraded").InnerText)
                Catch ex As Exception
                    ' This happens when the AppSettings.config has not yet been built or is corrupted .
                    ' A good test for this is to delete AppSettings.config from the
                    ' project's application subdirectory just prior to running the IDE.
                    ' Needed by VDoor
                    Me.mLicenseKey = DefaultLicenseKey
                    ' Only the first four settings are reset. Fields read before the failure keep
                    ' their file values, and the rest keep their previous values. Example: a file
                    ' lacking SettingsUpgraded keeps the host, plant and station values it read,
                    ' then has its license, antenna and power settings reset.
                    Me.mEnabledAntennas = DefaultEnabledAntennas
                    Me.mInventoryTxPower_dBm = DefaultInitInventoryTxPower_dBm
                    Me.mInitTxPower_dBm = DefaultInitTxPower_dBm
                    'Everything through PSP, self-learning upon first use
                End Try
                ' True is returned even when defaults were applied, so Load reports success for a
                ' file that loads as XML but has bad or missing elements.
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

    <HideModuleName()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' Exposes the shared instance as My.Settings; HideModuleName lets callers omit the module
        ''' name.
        ''' </summary>
        Friend ReadOnly Property Settings() As AppSettings
            Get
                Return AppSettings.Default
            End Get
        End Property

    End Module

End Namespace
