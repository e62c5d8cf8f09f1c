' Lets code list point indices, fetch each point by index, and read its position as an
' sVertexType.
Imports System.Windows.Forms

Public Interface searchableByPosition
    Function getPosition() As sVertexType
End Interface

Public Interface vertexProvider
    Function getPointByIndex(index As Integer) As searchableByPosition
    Function getPointIndicesList() As List(Of Integer)
End Interface
