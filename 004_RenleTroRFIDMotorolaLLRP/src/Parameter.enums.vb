''' <summary>
''' Gives each named parameter kind a fixed unsigned 32-bit subtype code, so a number can be matched
''' to its name and back. The numbers are grouped into bands, such as 250–256 for filter and time
''' values, 400 and up for tag operations and 500–504 for radio and version values. Declaration
''' order has no effect on any number.
''' </summary>
Public Enum ParameterSubtype As UInteger
    ''' <summary>
    ''' Every member sets its value explicitly and every value here is distinct, so moving lines
    ''' around is harmless but editing a number changes the code tied to that name.
    ''' </summary>
    MotoGeneralRequestCapabilities = 50UI
    MotoGeneralCapabilities = 1UI
    MotoAutonomousCapabilities = 100UI
    MotoTagEventsGenerationCapabilities = 120UI
    MotoLocationCapabilities = 130UI
    MotoFilterCapabilities = 200UI
    MotoPersistenceCapabilities = 300UI
    MotoGeneralGetParams = 51UI
    MotoRadioPowerState = 500UI
    MotoRadioUpdateStatusInfo = 501UI
    MotoRadioDutyCycle = 502UI
    MotoRadioDutyCycleTable = 503UI
    MotoVersion = 256UI
    MotoVersionList = 504UI
    MotoFilterRule = 254UI
    MotoFilterTimeOfDay = 251UI
    MotoFilterTimeRange = 252UI
    MotoUTCTimestamp = 250UI
    MotoFilterRSSIRange = 253UI
    MotoFindItem = 270UI
    MotoLocationResult = 271UI
    MotoAutonomousState = 101UI
    MotoTagEventSelector = 121UI
    MotoTagReportMode = 122UI
    MotoFilterList = 255UI
    MotoPersistenceSaveParams = 350UI
    MotoDefaultSpec = 102UI
    MotoTagEventList = 123UI
    MotoTagEventEntry = 124UI
    MotoC1G2LLRPCapabilities = 400UI
    MotoC1G2ExtendedPC = 450UI
    ''' <summary>
    ''' From 451 to 486, most operations take an odd code and their OpSpecResult takes the next even
    ''' one (BlockPermalock 453, result 454). The codes 463 to 466 are not operation and result
    ''' pairs.
    ''' </summary>
    MotoC1G2Recommission = 451UI
    MotoC1G2RecommissionOpSpecResult = 452UI
    MotoC1G2BlockPermalock = 453UI
    MotoC1G2BlockPermalockOpSpecResult = 454UI
    MotoNXPChangeEAS = 455UI
    MotoNXPChangeEASOpSpecResult = 456UI
    MotoNXPSetQuiet = 457UI
    MotoNXPSetQuietOpSpecResult = 458UI
    MotoNXPResetQuiet = 459UI
    MotoNXPResetQuietOpSpecResult = 460UI
    MotoNXPCalibrate = 461UI
    MotoNXPCalibrateOpSpecResult = 462UI
    MotoNXPEASAlarmSpec = 463UI
    MotoNXPEASAlarmNotification = 464UI
    MotoConnectionFailureReason = 465UI
    MotoCustomCommandOptions = 466UI
    MotoFujitsuChangeWordLock = 467UI
    MotoFujitsuChangeWordLockOpSpecResult = 468UI
    MotoFujitsuChangeBlockLock = 469UI
    MotoFujitsuChangeBlockLockOpSpecResult = 470UI
    MotoFujitsuReadBlockLock = 471UI
    MotoFujitsuReadBlockLockOpSpecResult = 472UI
    MotoFujitsuChangeBlockOrAreaGroupPassword = 473UI
    MotoFujitsuChangeBlockOrAreaGroupPasswordOpSpecResult = 474UI
    MotoFujitsuBurstWrite = 475UI
    MotoFujitsuBurstWriteOpSpecResult = 476UI
    MotoFujitsuBurstErase = 477UI
    MotoFujitsuBurstEraseOpSpecResult = 478UI
    MotoFujitsuAreaReadLock = 479UI
    MotoFujitsuAreaReadLockOpSpecResult = 480UI
    MotoFujitsuAreaWriteLock = 481UI
    MotoFujitsuAreaWriteLockOpSpecResult = 482UI
    MotoFujitsuAreaWriteLockWOPassword = 483UI
    MotoFujitsuAreaWriteLockWOPasswordOpSpecResult = 484UI
    MotoNXPChangeConfig = 485UI
    MotoNXPChangeConfigOpSpecResult = 486UI
    MotoImpinjQT = 487UI
    ''' <summary>
    ''' QTData sits at 488, between the QT operation at 487 and its result at 489, so this result is
    ''' two above its operation rather than one.
    ''' </summary>
    QTData = 488UI
    MotoImpinjQTOpSpecResult = 489UI
End Enum
