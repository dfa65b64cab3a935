Namespace Enums
    ''' <summary>
    ''' Error codes as Integer constants. Const values are compiled into every assembly that uses
    ''' them, so changing a value needs those assemblies rebuilt. Values must be unique across this
    ''' structure and all structures nested in it, because GetMessage and GetEnumNameByCode look
    ''' codes up by number only. Top-level codes lie from 0 to 99, and each nested structure owns
    ''' its own block: DataLoader 100, DataProcessor 200, WorkerInternalTasks 400, DataDuplicator
    ''' 500, DataConnectionBroker 550, Formula 700, DataTransform 800, FilesAndFolders 900, Menu
    ''' 950, DataStream 1000, Schedule 1100, Convert 1200, Editor 1300, DataFlow 2000.
    ''' </summary>
    Public Structure ErrorCodes

        ''' <summary>
        ''' The only code named as success. GetMessage still looks up a resource entry for it like
        ''' any other code.
        ''' </summary>
        Public Const Success = 0

        ''' <summary>
        ''' Its resource entry is also the fallback text GetMessage returns for any code that has no
        ''' entry of its own.
        ''' </summary>
        Public Const UnknownError = 1

        Public Const AccountTypeHasNoSufficientPermissions = 2

        ''' <summary>
        ''' The requested task was aborted by the user.
        ''' </summary>
        ''' <remarks>Reserved to DisplayHub display.</remarks>
        Public Const TaskAborted = 4

        ''' <summary>
        ''' The task was terminated during the process (application exited, service stopped, etc.).
        ''' </summary>
        ''' <remarks>Reserved to DisplayHub display.</remarks>
        Public Const TaskTerminated = 5

        ''' <summary>
        ''' The access of resource is forbidden to any user,
        ''' either temporarily or permanently.
        ''' </summary>
        Public Const ResourceLocked = 10

        Public Const PermissionInsufficient = 11

        Public Const QuotaReached = 12

        Public Const NotFound = 13

        ''' <summary>
        ''' Session key is required to process the request.
        ''' </summary>
        Public Const SessionKeyRequired = 14

        ''' <summary>
        ''' The requested session was not found.
        ''' </summary>
        Public Const SessionKeyNotFound = 15

        ''' <summary>
        ''' The requested user is inactive.
        ''' </summary>
        Public Const UserInactive = 16

        ''' <summary>
        ''' The requested user has no role in this function or module.
        ''' </summary>
        Public Const UserHasNoRole = 17

        ''' <summary>
        ''' The requested user is not logged into the current account.
        ''' </summary>
        Public Const MustBeTalvoLioAdmin = 18

        ''' <summary>
        ''' Account Subscription Type is insufficient for the requested functionality.
        ''' </summary>
        Public Const SubscriptionTypeTooLow = 19

        ''' <summary>
        ''' The requested role has no permissions for the requested module or function.
        ''' </summary>
        Public Const RolePermissionNotFound = 20


        ''' <summary>
        ''' The specified name is already assigned to an object in the same context.
        ''' </summary>
        Public Const NameIsNotUnique = 21

        ''' <summary>
        ''' A name is required for the object.
        ''' </summary>
        Public Const NameIsRequired = 22

        Public Const RegionDatabaseIsNotActive = 23

        Public Const UserDataLoginNotSet = 24

        ''' <summary>
        ''' The Aggregator cannot work without an owner.
        ''' </summary>
        Public Const ObjectMustHaveAnOwner = 25

        ''' <summary>
        ''' You cannot set permissions on an object contained inside a team folder.
        ''' </summary>
        Public Const SecurityIsManagedByTeamFolder = 26

        ''' <summary>
        ''' At least one of the specified value is not acceptable for the given context.
        ''' </summary>
        Public Const ValueIsNotAcceptable = 27

        ''' <summary>
        ''' NotImplemented and CustomError sit at the top of the 0 to 99 block, apart from the run
        ''' of codes 2 to 27.
        ''' </summary>
        Public Const NotImplemented = 98

        Public Const CustomError = 99

#Region " FUNCTIONS "

        ''' <summary>
        ''' This field is private, so GetFields, which returns public fields only, does not pick it
        ''' up while the map is built.
        ''' </summary>
        Private Shared _EnumNamesByCode As Dictionary(Of Integer, String)

        ''' <summary>
        ''' Looks the message up by number alone, so each constant needs a matching "ErrorCodeNNNN"
        ''' resource entry for its own text to appear.
        ''' </summary>
        Public Shared Function GetMessage(exitCode As Integer) As String
            ' The resource key is the code padded to four digits: 27 gives "ErrorCode0027" and
            ' 2102 gives "ErrorCode2102". A code above 9999 keeps all its digits, and a negative
            ' code gives a key like "ErrorCode-0005". The text comes from the resource manager for
            ' the current UI culture.
            Dim lMessage As String = [Global].Resources.ErrorCodes.ResourceManager.GetString(String.Format("ErrorCode{0}", exitCode.ToString("0000")))
            If lMessage IsNot Nothing Then
                GetMessage = lMessage
            Else
                ' Any code without its own resource entry falls back to the text for UnknownError.
                ' This includes a constant added here but not to the resources. If that entry is
                ' missing too, the result is Nothing.
                GetMessage = [Global].Resources.ErrorCodes.ResourceManager.GetString("ErrorCode0001") ' E0001     Unknown error.
            End If
        End Function

        Public Shared Function GetEnumNameByCode(exitCode As Integer) As String
            ' The map is built by reflection over the constants on first use and is only published
            ' once complete. Later calls only read it.
            If _EnumNamesByCode Is Nothing Then
                Dim lEnumNamesByCode = New Dictionary(Of Integer, String)

                Dim lType = GetType(ErrorCodes)
                For Each lTmpFieldInfo In lType.GetFields()
                    ' Top-level constants are added without a guard. A second constant with a
                    ' value already in the map makes Dictionary.Add throw ArgumentException. A
                    ' constant whose literal is not an Integer makes DirectCast throw
                    ' InvalidCastException. So every top-level value must be a distinct Integer.
                    lEnumNamesByCode.Add(DirectCast(lTmpFieldInfo.GetValue(Nothing), Integer), lTmpFieldInfo.Name)
                Next
                ' Only one level of public nested types is scanned. Constants in a non-public
                ' structure, or in a structure nested deeper, never get a name here.
                For Each lTmpType In lType.GetNestedTypes()
                    For Each lTmpFieldInfo In lTmpType.GetFields()
                        Try
                            ' Failures in nested structures are swallowed. A nested constant that
                            ' reuses a value already in the map is silently left out, and the name
                            ' registered first stays. The order of GetNestedTypes is not
                            ' guaranteed, so which of two colliding names wins is not fixed.
                            lEnumNamesByCode.Add(DirectCast(lTmpFieldInfo.GetValue(Nothing), Integer), lTmpFieldInfo.Name)
                        Catch e As Exception

                        End Try
                    Next
                Next
                _EnumNamesByCode = lEnumNamesByCode
            End If

            Dim lEnumName As String = Nothing
            _EnumNamesByCode.TryGetValue(exitCode, lEnumName)
            ' Returns Nothing for a code that has no constant. Names come back without their
            ' structure: 2102 and 818 both give "SqlException", and 1 and 465 both give
            ' "UnknownError".
            Return lEnumName
        End Function

#End Region

        ''' <summary>
        ''' Inside ErrorCodes the name Convert means this structure, not System.Convert. Code added
        ''' to this structure must write System.Convert to reach the conversion methods. These
        ''' members are numbers, not methods: ErrorCodes.Convert.ToBoolean is 1201.
        ''' </summary>
        Public Structure Convert
            ''' <summary>
            ''' 1200 is the general conversion failure. 1201 to 1206 each name the target type of
            ''' the failed conversion.
            ''' </summary>
            Public Const UnknownConvertError = 1200
            Public Const ToBoolean = 1201
            Public Const ToInteger = 1202
            Public Const ToNumber = 1203
            Public Const ToDate = 1204
            Public Const ToTime = 1205
            Public Const ToDateTime = 1206
        End Structure

        Public Structure DataConnectionBroker
            ''' <summary>
            ''' DataConnectionBroker codes run from 550 to 553, inside the block above
            ''' DataDuplicator's 500 and 501.
            ''' </summary>
            Public Const NoConnection = 550
            Public Const ConnectorIsNotCompatible = 551
            Public Const ConnectionTypeDoesNotMatch = 552
            Public Const BrokerInBroker = 553
        End Structure

        Public Structure DataDuplicator
            ''' <summary>
            ''' DataDuplicator codes are 500 and 501.
            ''' </summary>
            Public Const UnknownErrorInDataDuplicator = 500
            Public Const ErrorDuplicatingData = 501
        End Structure

#Region " DATAFLOW "
        'DataFlow: Usefull link here to know how to assign codes http://linkcrawler.com/error-codes.html
        Public Structure DataFlow
            ''' <summary>
            ''' Grouped by hundreds: the 2000s hold unknown failures and the missing node. The 2100s
            ''' hold node errors, the 2200s node sources, the 2300s columns, the 2400s the output
            ''' table and the 2500s the input table.
            ''' </summary>
            Public Const UnknownDataFlowError = 2000
            Public Const UnknownPreprocessError = 2001
            Public Const UnknownProcessError = 2002
            Public Const NoNode = 2003

            Public Const InvalidNode = 2100
            Public Const NodeNotFound = 2101
            ''' <summary>
            ''' Same name as DataTransform.SqlException (818). GetEnumNameByCode returns the bare
            ''' name, so only the number tells the two apart.
            ''' </summary>
            Public Const SqlException = 2102
            Public Const OutputDataCloneAlreadySelected = 2104

            Public Const RequiredNodeSource = 2202
            Public Const TooMuchSources = 2203
            Public Const SourceNotFound = 2204
            Public Const InvalidSource = 2205
            Public Const InvalidAsSource = 2206
            Public Const CircularDependencyDetected = 2207
            Public Const SourceNodeColumnNotFound = 2208
            Public Const RequiresMoreSources = 2209

            Public Const NoColumnSelected = 2300
            Public Const InvalidColumnName = 2301
            Public Const DuplicatedColumnName = 2302
            Public Const IncompatibleColumnType = 2303

            Public Const OutputTableNotSet = 2400
            Public Const OutputTableNotFound = 2401
            Public Const OutputColumnNotFound = 2402
            Public Const OutputColumnTypeIsDifferent = 2403

            Public Const InputTableNotSet = 2500
            Public Const InputTableNotFound = 2501
            Public Const InputColumnNotFound = 2502

            Public Const GroupedValuesNotSet = 2530
        End Structure
#End Region

        Public Structure DataLoader
            ''' <summary>
            ''' Each database connector has a consecutive pair, with the initialization failure
            ''' first and the load loop failure second. The general loader failures 100 to 102, 115
            ''' to 118 and 127 sit between these pairs.
            ''' </summary>
            Public Const InvalidArguments = 100
            Public Const InitializationFailed = 101
            Public Const WritingDataToWebServiceFailed = 102

            Public Const AccessDataLoadInitializationFailed = 103
            Public Const AccessDataLoadLoopFailed = 104

            Public Const LDAPDataLoadInitializationFailed = 105
            Public Const LDAPDataLoadLoopFailed = 106

            Public Const MySQLDataLoadInitializationFailed = 107
            Public Const MySQLDataLoadLoopFailed = 108

            Public Const ODBCDataLoadInitializationFailed = 109
            Public Const ODBCDataLoadLoopFailed = 110

            Public Const OracleDataLoadInitializationFailed = 111
            Public Const OracleDataLoadLoopFailed = 112

            Public Const SQLServerDataLoadInitializationFailed = 113
            Public Const SQLServerDataLoadLoopFailed = 114

            Public Const DataLoaderVersionIsOudated = 115
            Public Const FailedToReportSuccess = 116
            Public Const ColumnsNameNotUnique = 117
            Public Const TokenIsNotValid = 118

            Public Const MongoDBDataLoadInitializationFailed = 119
            Public Const MongoDBDataLoadLoopFailed = 120

            Public Const MariaDBDataLoadInitializationFailed = 121
            Public Const MariaDBDataLoadLoopFailed = 122

            Public Const PostgreSQLDataLoadInitializationFailed = 123
            Public Const PostgreSQLDataLoadLoopFailed = 124

            Public Const CassandraDataLoadInitializationFailed = 125
            Public Const CassandraDataLoadLoopFailed = 126

            Public Const CannotProcessDataBecauseAutoUpdating = 127

            Public Const ApacheHiveDataLoadInitializationFailed = 128
            Public Const ApacheHiveDataLoadLoopFailed = 129

            Public Const AmazonRedshiftDataLoadInitializationFailed = 130
            Public Const AmazonRedshifteDataLoadLoopFailed = 131

            ''' <summary>
            ''' This code is set apart at 150, outside the 100 to 131 run of the other loader codes.
            ''' </summary>
            Public Const SecurityTokenAlreadyUsed = 150
        End Structure

        Public Structure DataProcessor
            ''' <summary>
            ''' DataProcessor codes run without gaps from 200 to 289.
            ''' </summary>
            Public Const KeyValuesAreNotUnique = 200
            Public Const CouldNotGetDataMergeData = 201
            Public Const UnableToConnectToDataLoaderService = 202
            Public Const ErrorRetrievingUserInfo = 203
            Public Const ErrorRetrievingDataInfo = 204
            Public Const CouldNotConnectToDatabase = 205
            Public Const UnknownErrorGettingFileFromCloud = 206
            Public Const NoUpdateKeySet = 207
            Public Const UnknownErrorExtractingDataFromFile = 208
            Public Const FileDataImportPreparationFailed = 209
            Public Const DataLoaderDataImportPreparationFailed = 210
            Public Const SalesforceAPINotEnabled = 211
            Public Const UnknownErrorGettingDataFromGoogleAnalytics = 212
            Public Const UnknownErrorGettingDataFromTwitter = 213
            Public Const UnknownErrorGettingDataFromFacebook = 214
            Public Const UnknownErrorGettingDataFromSurveyMonkey = 215
            Public Const UnknownErrorGettingDataFromBasecamp = 216
            Public Const UnknownErrorGettingDataFromGoogleSheets = 217
            Public Const UnknownErrorGettingDataFromSmartsheet = 218
            Public Const UnknownErrorGettingDataFromRSS = 219
            Public Const UnknownErrorGettingDataFromWebService = 220
            Public Const WebDataImportPreparationFailed = 221
            Public Const UnableToDetermineDataSchema = 222
            Public Const UnableToCreateEmptyDataTable = 223
            Public Const ErrorWhileCopyingDataToDataTable = 224
            Public Const UnableToCopyDataTable = 225

            Public Const UnableToCreateSystemIndexColumn = 226
            Public Const ErrorFlushingDataFromMemoryToDatabase = 227
            Public Const DataLoadDataImportFailed = 228
            Public Const SalesforceDataImportFailed = 229
            Public Const UpdatingDataFailed = 230
            Public Const AppendingDataFailedBecauseSchemasDoNotMatch = 231
            Public Const UnknownErrorMergingData = 232
            Public Const UnknownErrorUpdatingColumnsFromDataMerge = 233
            Public Const OriginalDataCloneNotFound = 234
            Public Const ErrorWhileRenamingViews = 235
            Public Const ErrorReadingCsvFile = 236
            Public Const ErrorWhileRenamingTables = 237
            Public Const ErrorReadingExcelFile = 238
            Public Const NotEnoughAccountStorage = 239
            Public Const CouldNotGetColumnsMetaData = 240
            Public Const CouldNotUpdateColumnsMetaData = 241
            Public Const ErrorDroppingTemporaryTable = 242
            Public Const RequestToGetDropboxFileFailed = 243
            Public Const UnknownErrorGettingDropboxFile = 244
            Public Const CouldNotLoginFtpServer = 245
            Public Const UnknownErrorGettingFtpFile = 246
            Public Const CouldNotInitializeGoogleDriveService = 247
            Public Const CouldNotLogInGoogleDriveService = 248
            Public Const UnknownErrorGettingGoogleDriveFile = 249
            Public Const ErrorSavingGoogleDriveFile = 250
            Public Const UnableToDownloadHTTPFile = 251
            Public Const UnknownErrorGettingHttpFile = 252
            Public Const ErrorSavingOneDriveFile = 253
            Public Const UnableToConnectToOneDrive = 254
            Public Const UnableToCreateDataView = 255
            Public Const UnableToApplyTransformations = 256
            Public Const RollbackDataImportPreparationFailed = 257
            Public Const ErrorSavingBoxFile = 258
            Public Const FileTypeNotSupported = 259
            Public Const FileTypeComingSoon = 260
            Public Const UnknownErrorGettingDataFromGoogleBigQuery = 261
            Public Const RemoteAPIRateLimitExceeded = 262
            Public Const RemoteAPIAuthenticationFailure = 263
            Public Const FileDeletedFromRemoteStorage = 264
            Public Const FileGetTimeout = 265
            Public Const SheetNotFound = 266
            Public Const UnknownErrorGettingAmazonS3File = 267
            Public Const NoColumnsConsistentBetweenSourceAndDestination = 268
            Public Const LocalFileNotAccessible = 269
            Public Const UnknownErrorGettingDataFromZendesk = 270
            Public Const ForbiddenColumnType = 271
            Public Const WebServiceTimeout = 272
            Public Const DataSchemaNoLongerMatches = 273
            Public Const RequestToGetAzureStorageFileFailed = 274
            Public Const UnknownErrorGettingAzureStorageFile = 275
            Public Const UnknownErrorGettingDataFromGraphQL1 = 276
            Public Const GraphQL1ErrorInResponse = 277
            Public Const InvalidParameters = 278
            Public Const ErrorGettingSmartsheetItem = 279
            Public Const GoogleAdsCustomerNotSelected = 280
            Public Const UselessDataLoad = 281
            Public Const NoDeleteKeySet = 282
            Public Const UnknownErrorGettingData = 283
            Public Const DataCloneNotFound = 284
            Public Const DataConnectionNotFound = 285
            Public Const DataLoaderNotFound = 286
            Public Const DataLoaderNotEnabled = 287
            Public Const DataLoaderOutdated = 288
            Public Const DataLoaderNotConnected = 289
        End Structure

        Public Structure DataStream
            ''' <summary>
            ''' DataStream codes run without gaps from 1000 to 1012.
            ''' </summary>
            Public Const NotEnabled = 1000
            Public Const UrlNotUnique = 1001
            Public Const DataCloneMissing = 1002
            Public Const SecurityTokenInvalid = 1003
            Public Const UnknownErrorDuringDataStreamUpload = 1004
            Public Const ConfiguredAsWebStream = 1005
            Public Const DataConnectionDoesNotExist = 1006
            Public Const InvalidFileStorageParameters = 1007
            Public Const ConnectorNotAllowed = 1008
            Public Const UnknownErrorWhileExportingDataClone = 1009
            Public Const UnknownErrorWhileMovingFileFromFileStorage = 1010
            Public Const UnknownErrorWhileRenamingFileFromFileStorage = 1011
            Public Const UnknownErrorWhileWritingToFileStorage = 1012
        End Structure

#Region " DATATRANSFORM "

        Public Structure DataTransform

            ''' <summary>An aggregation is not specified for a column in an aggregate transformation.</summary>
            Public Const AggregationInvalid = 801

            ''' <summary>An aggregation is required is a column when the group by is used.</summary>
            Public Const AggregationRequired = 802

            ''' <summary>A circular reference is detected in calculated columns.</summary>
            Public Const CircularReferenceDetected = 803

            Public Const ColumnRequired = 804
            Public Const ColumnNotFound = 805
            Public Const ColumnTypeDeprecated = 806
            Public Const ColumnTypeIncompatible = 807

            ''' <summary>A column name specified in a transformation is empty.</summary>
            Public Const EmptyColumnName = 808

            ''' <summary>An empty string is specified for a value transform</summary>
            Public Const EmptyValue = 809

            Public Const FormulaError = 810
            Public Const GroupColumnRequired = 811

            ''' <summary>Values are missing for some number transformation.</summary>
            Public Const MissingProperties = 812

            Public Const PivotColumnRequired = 813
            Public Const PivotRowsRequired = 814
            Public Const PivotValuesRequired = 815
            Public Const ReplaceRequired = 816
            Public Const SchemaModificationImpacts = 817

            ''' <summary>
            ''' Same name as DataFlow.SqlException (2102); only the number tells the two apart in
            ''' GetEnumNameByCode.
            ''' </summary>
            Public Const SqlException = 818

            ''' <summary>New transformation produces an SQL injection on some view.</summary>
            Public Const SqlInjection = 819
            Public Const TestColumnTypeDeprecated = 820
            Public Const ToUnPivotColumnsRequired = 821

            Public Const CacheObsolete = 822

        End Structure

#End Region

#Region " EDITORS "

        Public Structure Editor
            ''' <summary>
            ''' Editor codes run from 1301 to 1304; 1300 is not assigned.
            ''' </summary>
            Public Const FilterNotSet = 1301
            Public Const FilterValueNotSet = 1302
            Public Const SingleValueExpected = 1303
            Public Const RangeOfValuesExpected = 1304
        End Structure

#End Region

#Region " FILES & FOLDERS "

        Public Structure FilesAndFolders
            ''' <summary>
            ''' FilesAndFolders codes run from 900 to 903.
            ''' </summary>
            Public Const FolderNotEmpty = 900
            Public Const FileTooLarge = 901
            Public Const NotEnoughSpace = 902
            Public Const CanNotMoveTeamFolderIntoPersonal = 903
        End Structure

#End Region

#Region " FORMULAS "

        Public Structure Formula
            ''' <summary>
            ''' Formula codes are grouped by tens: the 700s are general formula errors and the 710s
            ''' user-defined function arguments. The 720s cover injection and filter errors, the
            ''' 730s unknown names and the 740s filter syntax and names. The 750s cover date and
            ''' time arguments, the 770s wrong parameter types, 780 division by zero and 790 array
            ''' index. 703 is not assigned.
            ''' </summary>
            Public Const UnknownFormula = 700
            Public Const SyntaxError = 701
            Public Const UnknownCultureCode = 702
            Public Const UnableToEvaluateCalculatedColumn = 704
            Public Const InvalidDashboardFormula = 705

            Public Const CompareNullValue = 706

            ''' <summary>
            ''' The userdefined function is called with a missing argument.
            ''' </summary>
            Public Const ArgumentsMissing = 710

            ''' <summary>
            ''' The userdefined function is called with a too many arguments.
            ''' </summary>
            Public Const ArgumentsTooMany = 711

            ''' <summary>
            ''' The userdefined function is called with not enough arguments.
            ''' </summary>
            Public Const ArgumentsNotEnough = 712

            ''' <summary>
            ''' The userdefined function is called with an invalid argument.
            ''' </summary>
            Public Const ArgumentInvalid = 713

            Public Const CalculatedColumnInjection = 720

            Public Const DataFilterError = 721

            Public Const UnknownUserProperty = 730
            Public Const UnknownAccountProperty = 731
            Public Const UnknownDashboardProperty = 732
            Public Const UnknownWidgetName = 733
            Public Const UnknownFilterName = 734
            Public Const UnknownDashboardFilterName = 735
            Public Const UnknownFormulaName = 736
            Public Const UnknownParameterName = 737
            Public Const ParametersUseDeny = 738
            Public Const UnknownBinderProperty = 739

            Public Const BadFilterSyntax = 740
            Public Const UnknownAggregate = 741
            Public Const UnknownColumnName = 742
            Public Const UnknownDataCloneName = 743

            Public Const InvalidDatePartParameters = 750
            Public Const UnknownDataInfoProperty = 751
            Public Const UnknownDateInterval = 752
            Public Const UnknownTimeInterval = 753
            Public Const BadTimeFormat = 754
            Public Const UnknownTimezone = 755
            Public Const InvalidDateParameters = 756
            Public Const UnknownCalendarWeekRule = 757
            Public Const UnknownDayOfWeek = 758
            Public Const UnknownPeriod = 759
            Public Const UnknownFirstWeekDay = 760

            Public Const WrongParameterTypeString = 770
            Public Const WrongParameterTypeDateTime = 771
            Public Const WrongParameterTypeNumeric = 772
            Public Const WrongParameterTypeBoolean = 773
            Public Const WrongParameterTypeArray = 774
            Public Const WrongParameterTypeArrayOfNumber = 775
            Public Const WrongParameterTypeEmptyArray = 776

            Public Const DivideByZero = 780
            Public Const ArrayIndexOutOfBounds = 790

        End Structure

#End Region


        Public Structure Menu

            ''' <summary>
            ''' Menu codes are 950 and 951.
            ''' </summary>
            Public Const InvalidItem = 950
            Public Const AgreementNeeded = 951

        End Structure

#Region " SCHEDULE "

        ''' <summary>
        ''' Schedule holds a single code, 1100.
        ''' </summary>
        Public Structure Schedule
            ''' <summary>
            ''' An existing task is already running on the same scheduled or child scheduled task.
            ''' </summary>
            Public Const AlreadyRunning = 1100
        End Structure

#End Region

#Region "WorkerInternalTasks"
        ''' <summary>
        ''' WorkerInternalTasks covers 400 to 484. 417 to 421 and 451 are not assigned.
        ''' </summary>
        Public Structure WorkerInternalTasks
            ''' <summary>
            ''' Archival service could not archive the logs.
            ''' </summary>
            Public Const ErrorArchivingLogs = 400
            ''' <summary>
            ''' Archival service could not archive the tasks.
            ''' </summary>
            Public Const ErrorArchivingTasks = 401
            ''' <summary>
            ''' Error cleaning up DataHubs.
            ''' </summary>
            Public Const ErrorCleaningHubs = 402
            ''' <summary>
            ''' Error cleaning up sessions.
            ''' </summary>
            Public Const ErrorCleaningSessions = 403
            ''' <summary>
            ''' Error auto-closing supportTickets.
            ''' </summary>
            Public Const ErrorClosingSupportTickets = 404

            ''' <summary>
            ''' Error deleting dataClones.
            ''' </summary>
            Public Const ErrorDeletingDataClones = 405
            ''' <summary>
            ''' Error deleting useless Files.
            ''' </summary>
            Public Const ErrorDeletingFiles = 406
            ''' <summary>
            ''' Error during Janitor process (unknown).
            ''' </summary>
            Public Const UnknownErrorJanitor = 407 ' used for umbrella exceptions !!!

            ''' <summary>
            ''' Error updating CRM database.
            ''' </summary>
            Public Const ErrorUpdatingCRM = 408

            ''' <summary>
            ''' Error date informations writing administration user statistics email.
            ''' </summary>
            Public Const ErrorWritingAdministrationStatusEmail = 409
            ''' <summary>
            ''' Error date informations writing user status email.
            ''' </summary>
            Public Const ErrorWritingUserStatusEmail = 410
            ''' <summary>
            ''' Error retrieving latest news for user status email.
            ''' </summary>
            Public Const ErrorRetrievingNewsForStatusEmail = 411
            ''' <summary>
            ''' Error during send loop of user status email.
            ''' </summary>
            Public Const ErrorSendingUserStatusEmail = 412
            ''' <summary>
            ''' Error writing email for inactive user.
            ''' </summary>
            Public Const ErrorWritingEmailForInactiveUser = 413
            ''' <summary>
            ''' Error writing email for never logged in user.
            ''' </summary>
            Public Const ErrorWritingEmailForNeverLoggedInUser = 414

            Public Const ErrorReadingEmailQueue = 415

            ''' <summary>
            ''' Mailer cannot send the email.
            ''' </summary>
            Public Const UnknownErrorSendingEmail = 416

            ''' <summary>
            ''' Error occured during sending notifications for new globalNews.
            ''' </summary>
            Public Const ErrorSendingNewsNotifications = 422

            ''' <summary>
            ''' Cannot publish dashboard.
            ''' </summary>
            Public Const ErrorPublishingDashboard = 423
            ''' <summary>
            ''' Cannot take dashboard snapshot.
            ''' </summary>
            Public Const ErrorTakingSnapshot = 424
            ''' <summary>
            ''' Cannot check credit cards.
            ''' </summary>
            Public Const ErrorCheckingCreditCards = 425

            ''' <summary>
            ''' Cannot check trials that expire.
            ''' </summary>
            Public Const ErrorExpiryingTrials = 426

            ''' <summary>
            ''' Cannot generate invoices.
            ''' </summary>
            Public Const ErrorGeneratingInvoices = 427


            ''' <summary>
            ''' Cannot delete schedules defined for a number of years.
            ''' </summary>
            Public Const ErrorDeletingSchedules = 428
            ''' <summary>
            ''' Cannot delete user accounts after 90 days without sign-in.
            ''' </summary>
            Public Const ErrorDeletingNonActivatedAccounts = 429

            ''' <summary>
            ''' The account requested by the task is not found.
            ''' </summary>
            Public Const AccountNotFound = 430
            ''' <summary>
            ''' There is an error while deleting the account.
            ''' </summary>
            Public Const ErrorDeletingAccount = 431


            ''' <summary>
            ''' Cannot delete old logs.
            ''' </summary>
            Public Const ErrorCleaningLogs = 432
            ''' <summary>
            ''' Cannot delete old emails.
            ''' </summary>
            Public Const ErrorCleaningEmails = 433
            ''' <summary>
            ''' Cannot delete old recover passwords keys.
            ''' </summary>
            Public Const ErrorCleaningRecoverPasswordKeys = 434

            ''' <summary>
            ''' Error treating invoice payment.
            ''' </summary>
            Public Const ErrorProcessingInvoicePayment = 435

            ''' <summary>
            ''' Error on exporting task.
            ''' </summary>
            Public Const ErrorExporting = 436

            ''' <summary>
            ''' Error cleaning old exports.
            ''' </summary>
            Public Const ErrorCleaningExports = 437

            ''' <summary>
            ''' Error on importing task.
            ''' </summary>
            Public Const ErrorImporting = 438

            ''' <summary>
            ''' Error cleaning old supportTicket attachments.
            ''' </summary>
            Public Const ErrorCleaningSupportTicketAttachments = 439

            Public Const ErrorCheckingAlertsToTrigger = 440
            Public Const ErrorTriggeringAlert = 441

            ''' <summary>
            ''' Error while cleaning modified, deleted or unused dataTables and views.
            ''' </summary>
            Public Const ErrorCleaningTablesAndViews = 442

            Public Const ErrorCleaningLoginAttempts = 443
            Public Const UnknownErrorDuringEnterpriseTask = 444
            Public Const UnableToCreateTablesDuringEnterpriseSetup = 445
            Public Const UnableToCreateViewsDuringEnterpriseSetup = 446
            Public Const DataTableArchivalNotEnabled = 447
            Public Const DataTableArchivalError = 448

            Public Const ErrorCIAAgent = 449

            Public Const ErrorDeletingDashboards = 450
            Public Const ErrorCheckingGeoEncodingUsage = 452
            Public Const ErrorCheckingDataStorageStorageUsage = 453

            Public Const ErrorCheckingExpiringSSLCertificates = 454

            Public Const ErrorSendingNewsletter = 455

            Public Const ErrorBackingUpUserFiles = 456

            Public Const ErrorPublishingBinder = 457

            Public Const ErrorMigratingAccount = 458

            Public Const ErrorDuplicatingDashboard = 459
            Public Const ErrorUpdatingAccountGeoCode = 460

            Public Const ErrorWhileResettingUserDataFunctions = 461

            Public Const UserNotFound = 462
            Public Const UserNotEligible = 463

            Public Const UnknownErrorDuringSynchronizerTask = 464
            ''' <summary>
            ''' Inside WorkerInternalTasks the bare name UnknownError means this 465, not the
            ''' top-level 1, which is reached as ErrorCodes.UnknownError. GetEnumNameByCode returns
            ''' "UnknownError" for both.
            ''' </summary>
            Public Const UnknownError = 465
            Public Const UnknownErrorDuringIPLocationLoadingTask = 466
            Public Const ErrorPublishingDataClone = 467
            Public Const ErrorDeletingNonActivatedUsers = 468
            Public Const UnknownErrorDuringNotificationTask = 469
            Public Const NoValidRecipient = 470

            Public Const UnknownErrorDuringDataConnectionRefresh = 471

            Public Const UnknownErrorDuringRemoteFileImport = 472

            Public Const ErrorDuringAccountCreationFromAdminAPI = 473
            Public Const ErrorUpdatingWorkerTaskWithNewAccountRecId = 474
            Public Const ErrorUpdatingAccountSubscription = 475
            Public Const ErrorActivatingAccountOwner = 476
            Public Const ErrorUpdatingAccountSSOSettings = 477
            Public Const ErrorUpdatingAccountRegionDatabase = 478
            Public Const UnknownErrorDuringDatabaseCreationFromAdminAPI = 479
            Public Const UnknownErrorDuringAccountCreationProcessFromAdminAPI = 480
            Public Const ErrorWhileRetrivingPreviousWorkerTask = 481

            Public Const ErrorWhileUpdatingAccountLockStatus = 482

            Public Const ErrorCreatingUserDataLogin = 483
            Public Const ErrorDeletingDataStreams = 484

        End Structure
#End Region

    End Structure
End Namespace
