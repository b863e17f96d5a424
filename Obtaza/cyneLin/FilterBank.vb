' Combines several filters into one filter whose name and order are recomputed from its members on
' each read. The constructor rejects nested banks, so the bank is never a member of another bank.
' It stores the members read-only. The base order of 0 is never read, because Order is overridden
' here.
Imports System.Collections.ObjectModel


Namespace cyneLin
    Friend Class FilterBank
        Inherits Filter

        Private _Filters As ReadOnlyCollection(Of IFilter)

        ''' <summary>
        ''' Gets the list of filters that make up this filter bank
        ''' </summary>
        Public ReadOnly Property Filters As ReadOnlyCollection(Of IFilter)
            Get
                Return _Filters
            End Get
        End Property

        ''' <summary>
        ''' Returns the name of the filter
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Dim Buffer As String = ""

                For Each SubFilter In _Filters
                    Dim Delimiter As String
                    ' The delimiter depends on what has been built so far, so the first name gets
                    ' no prefix. For example, members named A and B give "A + B".
                    If Buffer.Length <= 0 Then
                        Delimiter = ""
                    Else
                        Delimiter = " + "
                    End If

                    Buffer = Buffer & Delimiter & SubFilter.Name
                Next

                Return Buffer
            End Get
        End Property

        ''' <summary>
        ''' Gets the order of the filter (total orders of filters combined)
        ''' </summary>
        Public Overrides ReadOnly Property Order As Integer
            Get
                ' The result is the sum of the member orders. For example,
                ' ButterworthHighAndLowPass joins two order-4 filters and reports 8.
                Dim SummedOrder As Integer = 0
                For Each SubFilter In _Filters
                    SummedOrder += SubFilter.Order
                Next

                Return SummedOrder
            End Get
        End Property

        Friend Sub New(ParamArray Filters As IFilter())
            MyBase.New(0)

            For Each SubFilter In Filters
                ' Only the members passed in are checked. Because banks cannot be added to banks,
                ' there is never more than one level of nesting.
                If TypeOf SubFilter Is FilterBank Then
                    Throw New NotSupportedException("Filter banks cannot be loaded as filters into a filter bank object.")
                End If
            Next

            ' The array is wrapped rather than copied, and Filters exposes it without any way to
            ' change it.
            _Filters = New ReadOnlyCollection(Of IFilter)(Filters)
        End Sub
    End Class
End Namespace
