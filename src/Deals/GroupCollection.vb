' Wraps a list of groups as a read-only collection that only code inside the assembly can create.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Deals

    <Serializable()> _
    Public Class GroupCollection
        Inherits ReadOnlyCollection(Of Group)

#Region "Constructors"

        Friend Sub New(ByVal groups As IList(Of Group))
            MyBase.New(groups)
        End Sub

#End Region

    End Class

End Namespace
