''' <summary>
''' Data operation contract. Update returns a string-keyed dictionary rather than a string.
''' </summary>
Public Interface IRepository


	Function Add() As String
	Function GetData() As String
	Function GetData(id As Integer) As String
	Function Update() As Dictionary(Of String, String)
	Function Delete() As String

End Interface
