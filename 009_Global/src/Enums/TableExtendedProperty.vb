Namespace Enums
    ''' <summary>
    ''' Lower-case property keys; State is stored as "previewstate", not "state".
    ''' </summary>
    Public Structure TableExtendedProperty
        ''' <summary>
        ''' The five row-count keys share the "rowcount" prefix, and every key in this structure is
        ''' a distinct string.
        ''' </summary>
        Public Const RowCountOriginal As String = "rowcountoriginal"
        Public Const RowCountProcessed As String = "rowcountprocessed"
        Public Const RowCountLoaded As String = "rowcountloaded"
        Public Const RowCountNotLoaded As String = "rowcountnotloaded"
        Public Const RowCountLoadedWithError As String = "rowcountloadedwitherror"
        Public Const UnableToPreview As String = "unabletopreview"
        Public Const SubTableCode As String = "subtablecode"
        ''' <summary>
        ''' Lookups must go through this constant, because a literal "state" key would not match the
        ''' stored name.
        ''' </summary>
        Public Const State As String = "previewstate"

    End Structure
End Namespace
