' Holds the TMemTable given at construction and exposes it to subclasses and the assembly through
' Table.
Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters

Public Class TMemRowBuilder

    Friend Sub New(ByVal Table As TMemTable)
        MyBase.New
        _Table = Table
    End Sub

    Protected Friend ReadOnly Property Table() As TMemTable
        Get
            Return _Table
        End Get
    End Property

    Private _Table As TMemTable
End Class
