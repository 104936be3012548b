Namespace Global.JalriNo.Common

''' <summary>
''' Value is a fraction, not a whole percent: Amount 200 with Value 0.05 gives 10.
''' </summary>
Public Class IPercentageCalculate
    Implements IAdjustmentCalculator

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fills in the order line's last adjustment, so the caller must append the adjustment for this
    ''' type before calling.
    ''' </summary>
    Public Overridable Function Calculate(ByVal IOrderLine As IOrderLine, _
                                          ByVal IOrderLineAdjustmentType As IOrderLineAdjustmentType) As IOrderLine Implements IAdjustmentCalculator.Calculate
        ' With no adjustments, Last is -1 and the indexing below fails.
        Dim Last As Integer = IOrderLine.OrderLineAdjustments.Count - 1
        ' Rounds to 10 decimal places: Amount 33.333 with Value 0.05 gives 1.66665.
        IOrderLine.OrderLineAdjustments(Last).Amount = Math.Round(IOrderLine.Amount * IOrderLineAdjustmentType.Value, 10)
        Return IOrderLine
    End Function
#End Region
End Class

End Namespace
