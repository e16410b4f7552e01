Option Strict On

''' <summary>
''' Values pass between components as plain Integers, so the number of an existing member must never
''' change. Give new codes fresh values. Each value must stay unique: VB accepts two members with
''' the same number, and ToString then gives only one of the names. An Integer that matches no
''' member still converts to ERetCode, so Enum.IsDefined is needed to tell unknown codes apart.
''' </summary>
Public Enum ERetCode As Integer
    ''' <summary>
    ''' Zero is also the default of any ERetCode that is declared but never assigned, so such a
    ''' variable reads as rc_Ok.
    ''' </summary>
    rc_Ok = 0
    ''' <summary>
    ''' rc_Error and rc_UndefinedError have different values, so a comparison against one never
    ''' matches the other.
    ''' </summary>
    rc_Error = 1
    rc_UndefinedError = 1430614642
    rc_InternalError = 1229288050
    rc_UnsupportedFeature = 1433301830
    rc_DisabledFeature = 1147761478                'Launch is disabled in registry
    rc_ReadError = 1380282994
    rc_WriteError = 1464169074
    rc_OutOfMemory = 1330472301
    rc_NotInitialized = 1313435241
    rc_InvalidDataExchangePtr = 1229210960
    rc_EmptyRange = 1164801106                     '"Запрошен пустой диапазон - не из чего выбирать"
    rc_EmptyList = 1164801100                      '"Запрошен пустой список - не из чего выбирать"
    rc_InvalidParameter = 1231976016               'Invalid input parameter
    rc_InvalidOperation = 1231976015
    rc_BadNumberOfParameters = 1113678926
    rc_UndefinedAction = 1433297985
    rc_IncorrectPassword = 1230009207              '"Введён неверный пароль"
    rc_NeedsPassword = 1313895287                  '"Требуется пароль"
    rc_RejectNotEncryptFilePsw = 1380861254        'Открыт зашифрованный файл, но пароль не требуется
    rc_FileIsEncryptedButPageIsnt = 1179206978     'Файл зашифрован, но страница документа нет
    rc_DifferentPermission = 1147758160            '"Запрещённые операция PDF"
    rc_BadData = 1113678916
    rc_BadOpen = 1113678927
    rc_UnknownEncoding = 1433290094
    rc_UnsupportedEncoding = 1432634734
    rc_ItemNotFound = 1229866606                   '"Запрошенный элемент не найден"
    rc_EndOfInputStream = 1162824019
    rc_OutputStreamOverflow = 1330859862
    rc_ObjectBusy = 1331839609
    rc_ProcessBusy = 1349665397
    rc_Cancel = 1131307884
    rc_UserAbort = 1096970868
    rc_UserRetry = 1383363193
    rc_InputFileMissing = 1229344105               'Missing or not specified input file name
    rc_AppendFileMissing = 1095126377              '"Не указаны дополняемые файлы"
    rc_FileNotExists = 1179534712
    rc_FileAlreadyExists = 1178682744              '"Файл уже существует"
    rc_UnsupportedFileType = 1433618004
    rc_FileFormatNotSupported = 1179012691
    rc_MaxFileSizeExceeded = 1296454469            'Превышение максимального размера исходного файла
    rc_MaxFileSizeExceededAndTrunc = 1297303124    'Превышение максимального размера полученного файла
    rc_InvalidFileSize = 1229345658                'Размер файла содержит недопустимое значение
    rc_BadFilename = 1111903841
    rc_FileIOError = 1179209541
    rc_FileHasZeroLength = 1179146828
    rc_FileNotFound = 1179534916                   'Запрошенный файл не существует = "is the file does not exists"
    rc_FilesNotFound = 1179864646
    rc_FileAccessDenied = 1178690372
    rc_CantCreateOutputFolder = 1128484678
    rc_FileLoadingFailed = 1179403873
    rc_FileConvertingFailed = 1178814049
    rc_FileTypeDisabled = 1179927657
    rc_InetError = 1231971653
    rc_HttpError = 1215590469
    rc_FtpError = 1182036037
    rc_ConnectFailed = 1131300460                  'Возможно проблема с сетью или с правами доступа (в др. случаях AccessViolation)
    rc_ShellExecError = 1397048690                 'Ошибка запуска файла PDF/Collection
    rc_ExeLaunchError = 1165511749                 'Ошибка запуска исполняемого файла плагина
    rc_PrintError = 1349676613
    rc_PrinterError = 1349666162                   '"Ошибки зарегистрированного принтера"
    rc_InvalidPrinterName = 1229999713             'Should be set by caller
    rc_OpenPrinterError = 1330660722               'PrintAPI error
    rc_NoPrintersFound = 1313895270                'Принтеры не найдены
    ''' <summary>
    ''' These two codes separate a partial print failure from a total one. Callers that treat any
    ''' nonzero code alike lose that difference.
    ''' </summary>
    rc_SomeDocumentsPrintError = 1399091269        'Продолжать работу
    rc_AllDocumentsPrintError = 1097101381         'Не продолжать работу
    rc_SetSelectedPrinterError = 1397968965        'Error while select printer
    rc_COMExcept = 1131375941
    rc_COMServerLost = 1131375955
    rc_COMServerCreationFailed = 1131375939
    rc_COMServerConfigurationFailed = 1131375943
    rc_CreateDispatchError = 1148416069
    rc_DDEError = 1147430213
    rc_QueueIsEmpty = 1363768133
    ''' <summary>
    ''' Both condition results are nonzero. A check against rc_Ok alone counts either one as
    ''' non-success.
    ''' </summary>
    rc_ConditionIsFalse = 1128875621
    rc_ConditionIsTrue = 1128879205
    ''' <summary>
    ''' This code reports success but is not zero. Code that tests only for rc_Ok treats it as a
    ''' failure.
    ''' </summary>
    rc_OkLoadedAnotherFilter = 1332429126
    rc_ChangeFilter = 1128688756
    rc_ThumbnailMissing = 1414359411               'Thumbnail missing in image file
    rc_ThumbnailNotSupported = 1414360691          'Thumbnail not supported in image file
    rc_BadImageFile = 1113678921
    rc_BadImageThumbnail = 1113678932
    rc_ImageDataMissing = 1229213033
    rc_BorderNotFound = 1114787430
    rc_SolidBorderColor = 1396863555
    rc_SizeOrPositionMismatch = 1397706829         'Error while document size or margins fitting, for return original size.

    rc_IncompatibleAppVersion = 1229025366         '"Incompatible application version"
    rc_UnsupportedAppVersion = 1430351958          '"Unsupported application version"
    rc_UnsupportedFormatForApp = 1229342273        '"Unsupported format for selected application"
    rc_ApplicationIsNotInstalled = 1097879113      '"Required application is not installed"
    'Common for image plugins
    rc_BadFileList = 1113671276                    'Error rc_BadFileList
    rc_FileExtensionIsntInList = 1178945865        'Extension from DocumentFile isn't in FileExtensionList
    rc_FileListIsEmpty = 1179404613                'Может возникать при последующей обработке
    rc_BadDocumentFile = 1113670726
    rc_UnsupportedDocumentType = 1433289812
    'Common
    rc_BadOrMissingSettingsFile = 1112493395       'Bad or Missing Settings file
    rc_InvalidConversion = 1229155958
    rc_ObjectIsOff = 1330204518
    rc_DocumentConversionError = 1147366981
    rc_DeleteDocumentError = 1145324914
    rc_StampFileLoadingFailed = 1397115974
    rc_InstallationError = 1232303173
    rc_NoPagesInRange = 1313884498                 'Документ не содержит страниц в указанном диапазоне

    '// FC plugins
    rc_FailedToLoadProductDll = 1179406404         '"Failed to load FineConverter Product dll"
    rc_UnknownPlugin = 1433292903                  '"Unknown plug-in"
    rc_PluginLaunchError = 1347175794              '"Launch process error" ("LaunchProcessError")
    rc_PluginTerminatedUnexpectedly = 1347704185   '"Plug-in terminated unexpectedly"
    rc_PluginMayBeDamaged = 1347240516             '"Plug-in damaged. Try to reinstall it"
    rc_PluginInternalError = 1348946245            '"Plug-in internal error"
    rc_PluginParametersError = 1348948037          '"Plug-in parameters error"
    rc_PluginTimeout = 1348949097                  '"Plug-in timeout"

    '// FC queue
    rc_FolderWatcherError = 1181505349             '"Folder watching stopped due error"
    rc_QueueExtractError = 1363494258              '"Can not get file from watching queue"
    rc_AllActionsFailed = 1094796908               '"All plug-in failed"
    rc_SomeActionsFailed = 1396786796              '"Some plug-ins failed"
    rc_RulesChainBreakByCondition = 1380139586     '"Rules chain was stopped by condition rule"
    ''' <summary>
    ''' The warning codes are nonzero. Any "code = rc_Ok" test treats them like failures, so
    ''' warnings have to be checked for by name.
    ''' </summary>
    rc_Warning_RuleDisabled = 1380215127           '"Rule is delayed"
    rc_Warning_RuleIdle = 1380541548               '"Rule do nothing"
    rc_Warning_RuleStopped = 1381201008            '"Rule stopped"
    rc_MoveFromInputFolderError = 1296451910       '"Can not move file from input folder"
    ''' <summary>
    ''' Members are Integer-typed. A new value above 2147483647 does not compile.
    ''' </summary>
    rc_PluginSettingsFileReadError = 1885819730    '"Error reading settings file"
    rc_PluginSettingsFileWriteError = 1885819735   '"Error saving settings file"
    rc_RuleLoadError = 1380730226                  '"Rule loading error"
End Enum
