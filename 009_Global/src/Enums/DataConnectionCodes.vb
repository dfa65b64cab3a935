' Holds the string codes that identify each kind of data connection, and a few shared predicates
' that sort a code into categories by checking whether it is in a fixed list. Callers pass the
' stored code string, which must match a constant's value exactly, so a code with different case
' or extra spaces matches nothing. CanRebuild depends on NonRefreshable; the other predicates
' stand alone. Every code that HasDataTable rejects is also in NonRefreshable, so a connection
' without a data table can never be rebuilt either.
Namespace Enums
    ''' <summary>
    ''' Declares only constants and shared functions, so no instance is ever needed; members are
    ''' reached as DataConnectionCodes.X.
    ''' </summary>
    Public Structure DataConnectionCodes

        ''' <summary>
        ''' Each constant's type is String, inferred from its literal. The predicates compare
        ''' against the lowercase value, not against the constant's name.
        ''' </summary>
        Public Const Access = "access"
        Public Const AccessCRM1 = "accesscrm1"
        Public Const Alchemer1 = "alchemer1"
        Public Const Airtable1 = "airtable1"
        Public Const AmazonAurora = "amazonaurora"
        Public Const AmazonDynamoDB = "amazondynamodb"
        Public Const AmazonDynamoDB2 = "amazondynamodb2"
        Public Const AmazonRedshift = "amazonredshift"
        Public Const AmazonS3 = "amazons3"
        Public Const ApacheHive1 = "apachehive1"
        Public Const AzureBlobStorage1 = "azureblobstorage1"
        Public Const Basecamp2 = "basecamp2"
        Public Const Basecamp3 = "basecamp3"
        Public Const Box = "box"
        Public Const BingAds1 = "bingads1"
        Public Const Cassandra = "cassandra"
        Public Const ConnectionBroker = "connectionbroker"
        Public Const ConstantContact = "constantcontact"
        Public Const Custom = "custom"
        ''' <summary>
        ''' The value differs from the name here and on the next line: DataFusion is "fusion" and
        ''' DataMerge is "merge". A stored code therefore has to be compared with the constant,
        ''' never with its name written in lowercase.
        ''' </summary>
        Public Const DataFusion = "fusion"
        Public Const DataMerge = "merge"
        Public Const Disconnected = "disconnected"
        Public Const Dropbox = "dropbox"
        Public Const Email = "email"
        Public Const Facebook1 = "facebook1"
        Public Const Facebook2 = "facebook2"
        Public Const FacebookAds = "facebookads"
        Public Const FormChangeLog = "formchangelog"
        Public Const FreshBooks1 = "freshbooks1"
        Public Const FreshBooks2 = "freshbooks2"
        Public Const FTP = "ftp"
        Public Const GoogleAds1 = "googleads1"
        Public Const GoogleAdWords = "googleadwords"
        Public Const GoogleAnalytics = "googleanalytics"
        Public Const GoogleAnalytics2 = "googleanalytics2"
        Public Const GoogleAnalyticsV41 = "googleanalyticsv41"
        Public Const GoogleAnalyticsQuery = "googleanalyticsquery"
        Public Const GoogleBigQuery = "googlebigquery"
        Public Const GoogleBigQuery2 = "googlebigquery2"
        Public Const GoogleDrive = "googledrive"
        Public Const GoogleSearchConsole1 = "googlesearchconsole1"
        Public Const GoogleSheets = "googlesheets"
        Public Const GraphQL1 = "graphql1"
        Public Const HTTP = "http"
        Public Const Hubspot = "hubspot"
        Public Const InfusionsoftDataService = "infusionsoft"
        Public Const InfusionsoftRest = "infusionsoftrest"
        Public Const Instagram = "instagram"
        Public Const InstagramBusiness1 = "instagrambusiness1"
        Public Const Jira1 = "jira1"
        Public Const Kochava = "kochava"
        Public Const LDAP = "ldap"
        Public Const LocalFile = "localfile"
        Public Const LinkedIn1 = "linkedin1"
        Public Const Mailchimp1 = "mailchimp1"
        Public Const MFiles1 = "mfiles1"
        Public Const Magento = "magento"
        Public Const MariaDB = "mariadb"
        Public Const MongoDB = "mongodb"
        Public Const MongoDBShell = "mongodbshell"
        Public Const Mothernode = "mothernode"
        Public Const MySQL = "mysql"
        Public Const NetSuite = "netsuite"
        Public Const NetSuite2 = "netsuite2"
        Public Const OData = "odata"
        Public Const OData2 = "odata2"
        Public Const ODBC = "odbc"
        Public Const OneDrive = "onedrive"
        Public Const OneDriveBusiness = "onedrivebusiness"
        Public Const Oracle = "oracle"
        Public Const Percona = "percona"
        Public Const PipeDrive = "pipedrive"
        Public Const PostgreSQL = "postgresql"
        Public Const QuickBooksOnline = "quickbooksonline"
        Public Const RingCentral1 = "ringcentral1"
        Public Const RSS = "rss"
        Public Const Salesforce = "salesforce"
        Public Const Salesforce2 = "salesforce2"
        Public Const Sellsy1 = "sellsy1"
        Public Const Shopify1 = "shopify1"
        Public Const Smartsheet = "smartsheet"
        Public Const Snowflake1 = "snowflake1"
        Public Const SqlServer = "sqlserver"
        Public Const SugarCRM = "sugarcrm"
        Public Const SugarCRM2 = "sugarcrm2"
        Public Const Supermetrics = "supermetrics"
        Public Const SurveyMonkey = "surveymonkey"
        Public Const SurveyMonkey2 = "surveymonkey2"
        Public Const Table = "table"
        Public Const TSheets = "tsheets"
        Public Const Twitter1 = "twitter1"
        Public Const Template = "template"
        Public Const Twitter2 = "twitter2"
        Public Const View = "view"
        Public Const WebService = "webservice"
        Public Const WooCommerce = "woocommerce"
        Public Const Xero = "xero"
        Public Const YouTubeAnalytics1 = "youtubeanalytics1"
        Public Const YouTubeAnalytics2 = "youtubeanalytics2"
        Public Const Zoho = "zoho"
        Public Const Zendesk = "zendesk"

        ''' <summary>
        ''' Returns True only for the fifteen database-style codes listed. A new array is built on
        ''' each call and searched with Enumerable.Contains, which uses ordinal string equality. For
        ''' example, "mysql" gives True while "MySQL" gives False, and Nothing gives False because
        ''' no element is Nothing.
        ''' </summary>
        Public Shared Function IsDataLoader(pCode As String) As Boolean
            Return {DataConnectionCodes.Access,
                    DataConnectionCodes.AmazonAurora,
                    DataConnectionCodes.AmazonRedshift,
                    DataConnectionCodes.ApacheHive1,
                    DataConnectionCodes.Cassandra,
                    DataConnectionCodes.LDAP,
                    DataConnectionCodes.MariaDB,
                    DataConnectionCodes.MongoDB,
                    DataConnectionCodes.MongoDBShell,
                    DataConnectionCodes.MySQL,
                    DataConnectionCodes.ODBC,
                    DataConnectionCodes.Oracle,
                    DataConnectionCodes.Percona,
                    DataConnectionCodes.PostgreSQL,
                    DataConnectionCodes.SqlServer
                                    }.Contains(pCode)
        End Function

        ''' <summary>
        ''' Only five codes qualify, and a newer variant of the same service is not among them. For
        ''' example, "twitter1" gives True but "twitter2" gives False, and "basecamp2" gives True
        ''' but "basecamp3" gives False.
        ''' </summary>
        Public Shared Function IsDataSet(pCode As String) As Boolean
            Return {DataConnectionCodes.Basecamp2,
                    DataConnectionCodes.Facebook1,
                    DataConnectionCodes.GoogleAnalytics,
                    DataConnectionCodes.SurveyMonkey,
                    DataConnectionCodes.Twitter1
                    }.Contains(pCode)
        End Function

        ''' <summary>
        ''' Some connections does not have a DataTable, so you should check before accessing any "DataTable" element.
        ''' </summary>
        ''' <param name="pCode"></param>
        ''' <returns></returns>
        Public Shared Function HasDataTable(pCode As String) As Boolean
            ' The result is negated, so any code not listed is treated as having a table,
            ' including unknown codes and Nothing. For example, "view" gives False and "mysql"
            ' gives True.
            Return Not {DataConnectionCodes.DataFusion,
                        DataConnectionCodes.DataMerge,
                        DataConnectionCodes.View
                        }.Contains(pCode)
        End Function

        ''' <summary>
        ''' True for every code outside NonRefreshable, including unknown codes. For example,
        ''' "email" gives False even though HasDataTable("email") is True, while "mysql" gives True.
        ''' Each call builds a fresh list through NonRefreshable.
        ''' </summary>
        Public Shared Function CanRebuild(pCode As String) As Boolean
            Return Not DataConnectionCodes.NonRefreshable.Contains(pCode)
        End Function

        ''' <summary>
        ''' A new List is returned on every call, so a caller can add or remove items without
        ''' changing what later calls or CanRebuild see.
        ''' </summary>
        Public Shared Function NonRefreshable() As List(Of String)
            Return {DataConnectionCodes.Custom,
                    DataConnectionCodes.DataFusion,
                    DataConnectionCodes.DataMerge,
                    DataConnectionCodes.Disconnected,
                    DataConnectionCodes.Email,
                    DataConnectionCodes.View
                    }.ToList
        End Function

    End Structure
End Namespace
