' Stand-in for MigraDoc's Unit and UnitType: a length that hands every value and conversion on to
' MigraDocCore's Unit, which the layout of MigraDocCore reads.
Imports M = MigraDocCore.DocumentObjectModel

Namespace MigraDoc.DocumentObjectModel

    ''' <summary>
    ''' This stub names only three unit types, while MigraDoc's UnitType also has Centimeter and
    ''' Pica, which callers here can't pass.
    ''' </summary>
    Public Enum UnitType
        Point = M.UnitType.Point
        Inch = M.UnitType.Inch
        Millimeter = M.UnitType.Millimeter
    End Enum

    Public Structure Unit
        Friend ReadOnly Core As M.Unit

        Friend Sub New(core As M.Unit)
            Me.Core = core
        End Sub

        Public Shared Function FromPoint(value As Double) As Unit
            Return New Unit(M.Unit.FromPoint(value))
        End Function

        Public Shared Function FromMillimeter(value As Double) As Unit
            Return New Unit(M.Unit.FromMillimeter(value))
        End Function

        Public Shared Function FromCentimeter(value As Double) As Unit
            Return New Unit(M.Unit.FromCentimeter(value))
        End Function

        Public Shared Function FromInch(value As Double) As Unit
            Return New Unit(M.Unit.FromInch(value))
        End Function

        Public ReadOnly Property Millimeter As Double
            Get
                Return Core.Millimeter
            End Get
        End Property

        Public ReadOnly Property Centimeter As Double
            Get
                Return Core.Centimeter
            End Get
        End Property

        Public Shared Widening Operator CType(value As Double) As Unit
            Return New Unit(New M.Unit(value))
        End Operator

        Public Shared Widening Operator CType(value As String) As Unit
            Return New Unit(M.Unit.Parse(value))
        End Operator
    End Structure

End Namespace
