''' <summary>
''' Declares repository operations returning strings. Update and IsValid return string-keyed
''' dictionaries, and GetData also takes an integer id.
''' </summary>
Public Interface IRepository


	Function Add() As String
	Function GetData() As String
	Function GetData(id As Integer) As String
	Function Update() As Dictionary(Of String, String)
	Function Delete() As String
	Function IsValid() As Dictionary(Of String, String)
	Function CancelEdit() As String
	Function GetPayeeData(id As Integer) As String
	Function GetPayerData(id As Integer) As String

End Interface
