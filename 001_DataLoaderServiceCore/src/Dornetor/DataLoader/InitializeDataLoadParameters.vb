' Carries the values a data source gathers before any rows flow, and is passed once to
' DataLoader.InitializeDataLoad.
Namespace Dornetor.DataLoader
	Public Class InitializeDataLoadParameters
        Public DatabaseVersion As String
		Public DataCloneRecId As Int32
		Public DataConnectionRecId As Int32
		Public JobRecId As Int64
		Public Sample As String
		Public TableMetaData As TableMetaData
	End Class
End Namespace
