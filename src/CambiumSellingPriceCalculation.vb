' Holds one editable set of pricing settings, chosen by Name, that says which source price
' standard cost and selling prices 1 to 4 each start from, together with freight, dealer discount,
' markup percentages and amounts, and per-price flags. The System.ComponentModel attributes tell a
' property grid how to label, describe and default each setting. The enum-typed source properties
' have no DefaultValue attribute and use ShouldSerialize and Reset method pairs for the same job.
' The only validation is in the standard-cost source setter. No price is computed here; the class
' only stores the settings and supplies a display label.
Imports J2.StringExtensions

Public Class CambiumSellingPriceCalculation
    ''' <summary>
    ''' Each instance gets a fresh Guid when it is constructed. ReadOnly stops edits in the grid,
    ''' and the parenthesized name sorts the property to the top of an alphabetical property grid.
    ''' </summary>
    <System.ComponentModel.ParenthesizePropertyName(True)> _
    <System.ComponentModel.ReadOnly(True)> _
    Public Property UID As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Per its description, a blank Name marks the fallback calculation, which ToString shows with
    ''' a placeholder label. Nothing here rejects blank or duplicate names.
    ''' </summary>
    <System.ComponentModel.ParenthesizePropertyName(True)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.Description("The Brand Description (From WatchGuard) for which this calculation will be used!. When left blank, it will be used as the default calculation for Brands not having any calculation formula.")> _
    Public Property Name As String = ""

    ''' <summary>
    ''' Each DefaultValue attribute must match its initializer. Freight starts at 10 and declares
    ''' 10, so the grid shows it unbolded until it is changed. If only the initializer became 12,
    ''' every new instance would appear modified, and Reset would set it back to 10.
    ''' </summary>
    <System.ComponentModel.Description("Freight Percentage")> _
    <System.ComponentModel.DisplayName("Freight Percentage")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "10")> _
    Public Property Freight As Decimal = 10

    <System.ComponentModel.Description("Dealer Discount Percentage")> _
    <System.ComponentModel.DisplayName("Dealer Discount Percentage")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property DealerDiscount As Decimal = 0

    <System.ComponentModel.Description("Std. Cost Markup Percentage")> _
    <System.ComponentModel.DisplayName("Std. Cost Markup Percentage")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property StdCostMarkupPerc As Decimal = 0

    <System.ComponentModel.Description("Std. Cost Markup Amount")> _
    <System.ComponentModel.DisplayName("Std. Cost Markup Amount")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property StdCostMarkupAmount As Decimal = 0


    ''' <summary>
    ''' These K_ defaults are instance fields, not constants. Each is used three ways: as the
    ''' starting value, as the comparison in the matching ShouldSerialize function, and as the
    ''' target of the matching Reset sub.
    ''' </summary>
    Private K_StdCostCalculatedOn_Default As enumCambiumPrice = enumCambiumPrice.EndUserListPrice
    ''' <summary>
    ''' A backing field is needed here only because this property checks its value; the SP source
    ''' properties below are auto-properties with no check.
    ''' </summary>
    Private _StdCostCalculatedOn As enumCambiumPrice = K_StdCostCalculatedOn_Default
    <System.ComponentModel.Description("On which WatchGuard Price the Std. Cost will be calculated.")> _
    <System.ComponentModel.DisplayName("Std. Cost Calculated On")> _
    Public Property StdCostCalculatedOn As enumCambiumPrice
        Get
            Return _StdCostCalculatedOn
        End Get
        Set
            ' Standard cost cannot be derived from itself, so choosing StdCost throws and leaves
            ' the previous source in place. A property grid reports the message and keeps the old
            ' value.
            If Value.Equals(enumCambiumPrice.StdCost) Then Throw New Exception("Standard Cost Calculation cannot be calculated on itself!")
            _StdCostCalculatedOn = Value
        End Set
    End Property
    ''' <summary>
    ''' Returning False when the value equals the default tells the component model the property is
    ''' unchanged, so it is shown unbolded and can be left out of designer serialization.
    ''' </summary>
    Public Function ShouldSerializeStdCostCalculatedOn() As Boolean
        Return Not (StdCostCalculatedOn = K_StdCostCalculatedOn_Default)
    End Function
    Public Sub ResetStdCostCalculatedOn()
        ' Writes the backing field directly and skips the setter's check. This does no harm
        ' because the default is EndUserListPrice, not StdCost.
        _StdCostCalculatedOn = K_StdCostCalculatedOn_Default
    End Sub

    <System.ComponentModel.Description("When false, calculation of SP1, SP2, Protected Margin and Std. Cost will be skipped and they will NOT be updated into the stock card.")> _
    <System.ComponentModel.DisplayName("Calculate SPs, Protected Margin and Std. Cost")> _
    <System.ComponentModel.DefaultValue(True)> _
    Public Property CalculateSPAndStdCost As Boolean = True

    ''' <summary>
    ''' Unlike the standard-cost source, the SP1 to SP4 sources accept any member, including StdCost
    ''' and NULL, because they have no setter logic.
    ''' </summary>
    Private K_SP1CalculatedOn_Default As enumCambiumPrice = enumCambiumPrice.LandedRRP
    <System.ComponentModel.Description("On which WatchGuard Price the SP1 will be calculated.")> _
    <System.ComponentModel.DisplayName("SP1 Calculated On")> _
    Public Property SP1CalculatedOn As enumCambiumPrice = K_SP1CalculatedOn_Default
    Public Function ShouldSerializeSP1CalculatedOn() As Boolean
        Return Not (SP1CalculatedOn = K_SP1CalculatedOn_Default)
    End Function
    Public Sub ResetSP1CalculatedOn()
        SP1CalculatedOn = K_SP1CalculatedOn_Default
    End Sub

    <System.ComponentModel.Description("SP1 Markup Percentage")> _
    <System.ComponentModel.DisplayName("SP1 Markup Percentage")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice1MarkupPerc As Decimal = 0

    <System.ComponentModel.Description("SP1 Markup Amount")> _
    <System.ComponentModel.DisplayName("SP1 Markup Amount")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice1MarkupAmount As Decimal = 0

    <System.ComponentModel.Description("SP1 Add Freight")> _
    <System.ComponentModel.DisplayName("SP1 Add Freight")> _
    <System.ComponentModel.DefaultValue(True)> _
    Public Property SellingPrice1AddFreight As Boolean = True

    <System.ComponentModel.Description("SP1 will only be updated the first time the stock card is created")> _
    <System.ComponentModel.DisplayName("SP1 Update Only on Insert")> _
    <System.ComponentModel.DefaultValue(False)> _
    Public Property SellingPrice1UpdateOnlyOnInsert As Boolean = False


    Private K_SP2CalculatedOn_Default As enumCambiumPrice = enumCambiumPrice.CostAtSupplier
    <System.ComponentModel.Description("On which WatchGuard Price the SP2 will be calculated.")> _
    <System.ComponentModel.DisplayName("SP2 Calculated On")> _
    Public Property SP2CalculatedOn As enumCambiumPrice = K_SP2CalculatedOn_Default
    Public Function ShouldSerializeSP2CalculatedOn() As Boolean
        Return Not (SP2CalculatedOn = K_SP2CalculatedOn_Default)
    End Function
    Public Sub ResetSP2CalculatedOn()
        SP2CalculatedOn = K_SP2CalculatedOn_Default
    End Sub

    <System.ComponentModel.Description("SP2 Markup Percentage")> _
    <System.ComponentModel.DisplayName("SP2 Markup Percentage")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice2MarkupPerc As Decimal = 0

    <System.ComponentModel.Description("SP2 Markup Amount")> _
    <System.ComponentModel.DisplayName("SP2 Markup Amount")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice2MarkupAmount As Decimal = 0

    <System.ComponentModel.Description("SP2 Add Freight")> _
    <System.ComponentModel.DisplayName("SP2 Add Freight")> _
    <System.ComponentModel.DefaultValue(True)> _
    Public Property SellingPrice2AddFreight As Boolean = True

    <System.ComponentModel.Description("SP2 will only be updated the first time the stock card is created")> _
    <System.ComponentModel.DisplayName("SP2 Update Only on Insert")> _
    <System.ComponentModel.DefaultValue(False)> _
    Public Property SellingPrice2UpdateOnlyOnInsert As Boolean = False


    ''' <summary>
    ''' SP3 and SP4 default to the NULL member, while SP1 and SP2 default to real price sources. So
    ''' their ShouldSerialize functions return True as soon as any real source is chosen.
    ''' </summary>
    Private K_SP3CalculatedOn_Default As enumCambiumPrice = enumCambiumPrice.NULL
    <System.ComponentModel.Description("On which WatchGuard Price the SP3 will be calculated.")> _
    <System.ComponentModel.DisplayName("SP3 Calculated On")> _
    Public Property SP3CalculatedOn As enumCambiumPrice = K_SP3CalculatedOn_Default
    Public Function ShouldSerializeSP3CalculatedOn() As Boolean
        Return Not (SP3CalculatedOn = K_SP3CalculatedOn_Default)
    End Function
    Public Sub ResetSP3CalculatedOn()
        SP3CalculatedOn = K_SP3CalculatedOn_Default
    End Sub

    <System.ComponentModel.Description("SP3 Markup Percentage")> _
    <System.ComponentModel.DisplayName("SP3 Markup Percentage")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice3MarkupPerc As Decimal = 0

    <System.ComponentModel.Description("SP3 Markup Amount")> _
    <System.ComponentModel.DisplayName("SP3 Markup Amount")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice3MarkupAmount As Decimal = 0

    <System.ComponentModel.Description("SP3 Add Freight")> _
    <System.ComponentModel.DisplayName("SP3 Add Freight")> _
    <System.ComponentModel.DefaultValue(True)> _
    Public Property SellingPrice3AddFreight As Boolean = True

    <System.ComponentModel.Description("SP3 will only be updated the first time the stock card is created")> _
    <System.ComponentModel.DisplayName("SP3 Update Only on Insert")> _
    <System.ComponentModel.DefaultValue(False)> _
    Public Property SellingPrice3UpdateOnlyOnInsert As Boolean = False


    Private K_SP4CalculatedOn_Default As enumCambiumPrice = enumCambiumPrice.NULL
    <System.ComponentModel.Description("On which WatchGuard Price the SP4 will be calculated.")> _
    <System.ComponentModel.DisplayName("SP4 Calculated On")> _
    Public Property SP4CalculatedOn As enumCambiumPrice = K_SP4CalculatedOn_Default
    Public Function ShouldSerializeSP4CalculatedOn() As Boolean
        Return Not (SP4CalculatedOn = K_SP4CalculatedOn_Default)
    End Function
    Public Sub ResetSP4CalculatedOn()
        SP4CalculatedOn = K_SP4CalculatedOn_Default
    End Sub

    <System.ComponentModel.Description("SP4 Markup Percentage")> _
    <System.ComponentModel.DisplayName("SP4 Markup Percentage")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice4MarkupPerc As Decimal = 0

    <System.ComponentModel.Description("SP4 Markup Amount")> _
    <System.ComponentModel.DisplayName("SP4 Markup Amount")> _
    <System.ComponentModel.DefaultValue(GetType(Decimal), "0")> _
    Public Property SellingPrice4MarkupAmount As Decimal = 0

    <System.ComponentModel.Description("SP4 Add Freight")> _
    <System.ComponentModel.DisplayName("SP4 Add Freight")> _
    <System.ComponentModel.DefaultValue(True)> _
    Public Property SellingPrice4AddFreight As Boolean = True

    <System.ComponentModel.Description("SP4 will only be updated the first time the stock card is created")> _
    <System.ComponentModel.DisplayName("SP4 Update Only on Insert")> _
    <System.ComponentModel.DefaultValue(False)> _
    Public Property SellingPrice4UpdateOnlyOnInsert As Boolean = False


    ''' <summary>
    ''' Gives the label shown wherever the object is rendered as text: the Name when it has content,
    ''' otherwise a fixed placeholder for the blank-named fallback calculation.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not Name.IsNullOrEmpty Then
            Return Name
        End If
        Return "{Default for no Category}"
    End Function

    ''' <summary>
    ''' Members take implicit values 0 to 4 in declaration order, so EndUserListPrice is 0 and NULL
    ''' is 4. An unassigned value of this type therefore means EndUserListPrice, not NULL. Inserting
    ''' or reordering members changes the number behind any value stored numerically.
    ''' </summary>
    Public Enum enumCambiumPrice
        EndUserListPrice
        LandedRRP
        StdCost
        CostAtSupplier
        NULL
    End Enum
End Class
