' Exposes a list of DealInfo as a read-only collection that only code inside the assembly can
' create.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Deals

    <Serializable()> _
    Public Class DealInfoCollection
        Inherits ReadOnlyCollection(Of DealInfo)

#Region "Constructors"

        Friend Sub New(ByVal deals As IList(Of DealInfo))
            MyBase.New(deals)
        End Sub

#End Region

    End Class

End Namespace
