Option Strict On

Namespace j.i.j.j.i
''' <summary>
''' Element of a binary field <see cref="BinaryField"/>, in the field's array layout.
''' </summary>
Friend Class FieldElement
    Implements System.ICloneable

    ''' <summary>
    ''' The field of the element.
    ''' </summary>
    Public Field As BinaryField
    ''' <summary>
    ''' The element's array: its count of coefficients, then the coefficients.
    ''' </summary>
    Public Coefficients() As UInteger = New UInteger(BinaryField.ElementSize - 1) {}

#Region " Constructors"
    ''' <summary>
    ''' Leaves Field as Nothing; every operator reads left.Field, so an element built this way needs
    ''' Field set before it is a left operand.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal field As BinaryField)
        Me.Field = field
    End Sub
#End Region

#Region " Operators"
    ''' <summary>
    ''' The sum takes its field from left alone and, unlike the two product paths, is stored as Add
    ''' returns it with no Reduce call.
    ''' </summary>
    Public Shared Operator +(ByVal left As FieldElement, ByVal right As FieldElement) As FieldElement
        Dim result As New FieldElement(left.Field)
        result.Coefficients = left.Field.Add(left.Coefficients, right.Coefficients)
        Return result
    End Operator

    ''' <summary>
    ''' The array from Multiply goes through Reduce in place before the element is returned.
    ''' </summary>
    Public Shared Operator *(ByVal left As FieldElement, ByVal right As FieldElement) As FieldElement
        Dim result As New FieldElement(left.Field)
        result.Coefficients = left.Field.Multiply(left.Coefficients, right.Coefficients)
        left.Field.Reduce(result.Coefficients)
        Return result
    End Operator

    ''' <summary>
    ''' Division is multiplication by Inverse of right's coefficients, reduced the same way as the
    ''' product.
    ''' </summary>
    Public Shared Operator /(ByVal left As FieldElement, ByVal right As FieldElement) As FieldElement
        Dim result As New FieldElement(left.Field)
        result.Coefficients = left.Field.Multiply(left.Coefficients, left.Field.Inverse(right.Coefficients))
        left.Field.Reduce(result.Coefficients)
        Return result
    End Operator
#End Region

#Region " Interface ICloneable (Public Methods)"
    ''' <summary>
    ''' The copy shares the same Field object but gets its own coefficient array, filled by
    ''' BinaryField.Copy.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim copy As New FieldElement(Field)
        BinaryField.Copy(Coefficients, copy.Coefficients)
        Return copy
    End Function
#End Region
End Class
End Namespace
