' Carries the database version, record ids, sample and table metadata handed to a loader's
' InitializeDataLoad.
Imports [Global]

Namespace DataLoaderServiceCore
	Public Class InitializeDataLoadParameters
		Public DatabaseVersion As String
		Public DataCloneRecId As Integer
		Public DataConnectionRecId As Integer
		Public JobRecId As Long
		Public Sample As String
		Public TableMetaData As TableMetaData
	End Class
End Namespace
