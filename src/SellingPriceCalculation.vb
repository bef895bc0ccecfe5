' Holds one brand's price-calculation settings for editing in a property grid. It stores a freight
' percentage and, for the standard cost and four selling prices, the source price each is based
' on, a percentage markup, a fixed markup and whether freight is added; the selling prices also
' carry a flag to write the value only when a stock card is first created. The constructor seeds
' every backing field with the defaults the DefaultValue attributes declare, so a fresh instance
' shows no modified entries. The enum-typed bases carry no DefaultValue attribute; instead each
' pairs a K_ default field with ShouldSerialize and Reset methods, which the component model finds
' by name. No price is computed here; the object only stores settings.
Imports System.ComponentModel
Imports J2

''' <summary>
''' One instance holds one brand's settings, or the fallback settings when Name is blank, per the
''' Name description; ToString supplies the label shown for it.
''' </summary>
Public Class SellingPriceCalculation
    ''' <summary>
    ''' Source price a calculated value is based on. Members take the values 0 to 4 in order, so an
    ''' unset enum field would read as Dealer; NULL is the fifth choice and is the default for SP3
    ''' and SP4.
    ''' </summary>
    Public Enum enumZalletoPrice
        Dealer
        Reseller
        EndUser
        StdCost
        NULL
    End Enum

    ''' <summary>
    ''' Field initializers, including every K_ default below, run before this body, so the five
    ''' CalculatedOn assignments read Dealer, EndUser, Reseller, NULL and NULL rather than zero.
    ''' Assigning backing fields directly also bypasses the StdCostCalculatedOn setter check.
    ''' </summary>
    Public Sub New()
        ' _Skip, _UID and _Name are the backing fields of the three auto-implemented properties
        ' Skip, UID and Name.
        _Skip = False
        ' Each new instance gets a fresh identifier; the grid shows UID read-only, but code can
        ' still assign it.
        _UID = Guid.NewGuid
        _Name = ""

        ' Must stay equal to the DefaultValue of 6 on Freight; if they differ, a new object opens
        ' with Freight shown as modified, and Reset sets a different number than the constructor.
        _Freight = 6
        _StdCostMarkupPerc = 0D
        _StdCostMarkupAmount = 0D
        _StdCostAddFreight = True
        _StdCostCalculatedOn = K_StdCostCalculatedOn_Default

        _SP1CalculatedOn = K_SP1CalculatedOn_Default
        _SellingPrice1MarkupPerc = 0D
        _SellingPrice1MarkupAmount = 0D
        _SellingPrice1AddFreight = True
        _SellingPrice1UpdateOnlyOnInsert = False

        _CalculateSPAndStdCost = True

        _SP2CalculatedOn = K_SP2CalculatedOn_Default
        _SellingPrice2MarkupPerc = 0D
        _SellingPrice2MarkupAmount = 0D
        _SellingPrice2AddFreight = True
        _SellingPrice2UpdateOnlyOnInsert = False

        _SP3CalculatedOn = K_SP3CalculatedOn_Default
        _SellingPrice3MarkupPerc = 0D
        _SellingPrice3MarkupAmount = 0D
        _SellingPrice3AddFreight = True
        _SellingPrice3UpdateOnlyOnInsert = False

        _SP4CalculatedOn = K_SP4CalculatedOn_Default
        _SellingPrice4MarkupPerc = 0D
        _SellingPrice4MarkupAmount = 0D
        _SellingPrice4AddFreight = True
        _SellingPrice4UpdateOnlyOnInsert = False

    End Sub

    ''' <summary>
    ''' Auto-implemented; the constructor sets it to False to match the attribute.
    ''' </summary>
    <DefaultValue(False),
     System.ComponentModel.Description("When True, items in this brand will be skipped.")>
    Public Property Skip As Boolean

    ''' <summary>
    ''' ReadOnly(True) only stops editing in the property grid; the setter stays public.
    ''' ParenthesizePropertyName wraps the name in parentheses, which sorts it to the top of an
    ''' alphabetical grid.
    ''' </summary>
    <ParenthesizePropertyName(True), [ReadOnly](True)>
    Public Property UID As Guid

    ''' <summary>
    ''' An empty string is the default; ToString then shows a fixed placeholder instead of the name.
    ''' </summary>
    <ParenthesizePropertyName(True),
     DefaultValue(""),
     System.ComponentModel.Description("The Brand Description (From Zalleto) for which this calculation will be used!. When left blank, it will be used as the default calculation for Brands not having any calculation formula.")>
    Public Property Name As String

    ''' <summary>
    ''' The DefaultValue string "6" is converted to Decimal 6 through the attribute's type overload,
    ''' matching the constructor.
    ''' </summary>
    <System.ComponentModel.Description("Freight Percentage on Dealer Price"),
     DefaultValue(GetType(Decimal), "6"),
     DisplayName("Freight Percentage on Dealer Price")>
    Public Property Freight As Decimal
        Get
            Return _Freight
        End Get
        Set(value As Decimal)
            _Freight = value
        End Set
    End Property

    ''' <summary>
    ''' Plain backing field; the property adds no validation, so negative or very large percentages
    ''' are stored as given.
    ''' </summary>
    Private _Freight As Decimal

    <System.ComponentModel.Description("Std. Cost Markup Percentage"),
     DefaultValue(GetType(Decimal), "0"),
     DisplayName("Std. Cost Markup Percentage")>
    Public Property StdCostMarkupPerc As Decimal
        Get
            Return _StdCostMarkupPerc
        End Get
        Set(value As Decimal)
            _StdCostMarkupPerc = value
        End Set
    End Property

    Private _StdCostMarkupPerc As Decimal

    ''' <summary>
    ''' Markup amount, kept separate from the percentage; both start at 0 in the constructor and the
    ''' attributes.
    ''' </summary>
    <System.ComponentModel.Description("Std. Cost Markup Amount"),
    DefaultValue(GetType(Decimal), "0"),
    DisplayName("Std. Cost Markup Amount")>
    Public Property StdCostMarkupAmount As Decimal
        Get
            Return _StdCostMarkupAmount
        End Get
        Set(value As Decimal)
            _StdCostMarkupAmount = value
        End Set
    End Property

    Private _StdCostMarkupAmount As Decimal

    ''' <summary>
    ''' Defaults to True in both attribute and constructor; the four SP add-freight flags follow the
    ''' same pattern.
    ''' </summary>
    <System.ComponentModel.Description("Std. Cost Add Freight"),
    DefaultValue(True),
    DisplayName("Std. Cost Add Freight")>
    Public Property StdCostAddFreight As Boolean
        Get
            Return _StdCostAddFreight
        End Get
        Set(value As Boolean)
            _StdCostAddFreight = value
        End Set
    End Property

    Private _StdCostAddFreight As Boolean


    ''' <summary>
    ''' No DefaultValue attribute here; ShouldSerializeStdCostCalculatedOn and
    ''' ResetStdCostCalculatedOn below play that role against K_StdCostCalculatedOn_Default.
    ''' </summary>
    <System.ComponentModel.Description("On which Zalleto Price the Std. Cost will be calculated."),
     DisplayName("Std. Cost Calculated On")>
    Public Property StdCostCalculatedOn As enumZalletoPrice
        Get
            Return _StdCostCalculatedOn
        End Get
        Set(value As enumZalletoPrice)
            ' Rejects basing the standard cost on itself with a plain Exception. The constructor
            ' and ResetStdCostCalculatedOn write the field directly and skip this check, which
            ' causes no conflict because their default is Dealer.
            If value.Equals(enumZalletoPrice.StdCost) Then Throw New Exception("Standard Cost Calculation cannot be calculated on itself!")
            _StdCostCalculatedOn = value
        End Set
    End Property

    ''' <summary>
    ''' Instance field rather than a constant, initialized before the constructor body; changing it
    ''' alters what new objects, Reset and ShouldSerialize treat as default.
    ''' </summary>
    Private K_StdCostCalculatedOn_Default As enumZalletoPrice = enumZalletoPrice.Dealer
    Private _StdCostCalculatedOn As enumZalletoPrice

    ''' <summary>
    ''' VS Designer will call this method to determine
    ''' if the value should be serialized in designed code.
    ''' </summary>
    Public Function ShouldSerializeStdCostCalculatedOn() As Boolean
        ' Example: with the default Dealer this returns False; after choosing EndUser it returns
        ' True, so the value is persisted and the grid shows it as modified.
        Return Not StdCostCalculatedOn = K_StdCostCalculatedOn_Default
    End Function
    ''' <summary>
    ''' VS Designer will call this method when
    ''' "Reset" is selected from the right-click context menu
    ''' in the "property browser."  This allows us to restore
    ''' the default value.
    ''' </summary>
    Public Sub ResetStdCostCalculatedOn()
        ' Writes the field, not the property, so the setter's self-reference check is not run.
        _StdCostCalculatedOn = K_StdCostCalculatedOn_Default
    End Sub

    <System.ComponentModel.Description("On which Zalleto Price the SP1 will be calculated."),
     DisplayName("SP1 Calculated On")>
    Public Property SP1CalculatedOn As enumZalletoPrice
        Get
            Return _SP1CalculatedOn
        End Get
        Set(value As enumZalletoPrice)
            ' Unlike the standard cost setter, any member, including StdCost and NULL, is
            ' accepted.
            _SP1CalculatedOn = value
        End Set
    End Property

    ''' <summary>
    ''' EndUser is SP1's default; the constructor copies it into _SP1CalculatedOn.
    ''' </summary>
    Private K_SP1CalculatedOn_Default As enumZalletoPrice = enumZalletoPrice.EndUser
    Private _SP1CalculatedOn As enumZalletoPrice

    ''' <summary>
    ''' VS Designer will call this method to determine
    ''' if the value should be serialized in designed code.
    ''' </summary>
    Public Function ShouldSerializeSP1CalculatedOn() As Boolean
        Return Not SP1CalculatedOn = K_SP1CalculatedOn_Default
    End Function
    ''' <summary>
    ''' VS Designer will call this method when
    ''' "Reset" is selected from the right-click context menu
    ''' in the "property browser."  This allows us to restore
    ''' the default value.
    ''' </summary>
    Public Sub ResetSP1CalculatedOn()
        _SP1CalculatedOn = K_SP1CalculatedOn_Default
    End Sub

    ''' <summary>
    ''' SP1's percentage and amount markups are independent settings, both starting at 0; the same
    ''' layout repeats for SP2 to SP4.
    ''' </summary>
    <System.ComponentModel.Description("SP1 Markup Percentage"),
     DefaultValue(GetType(Decimal), "0"),
     DisplayName("SP1 Markup Percentage")>
    Public Property SellingPrice1MarkupPerc As Decimal
        Get
            Return _SellingPrice1MarkupPerc
        End Get
        Set(value As Decimal)
            _SellingPrice1MarkupPerc = value
        End Set
    End Property

    Private _SellingPrice1MarkupPerc As Decimal

    <System.ComponentModel.Description("SP1 Markup Amount"),
    DefaultValue(GetType(Decimal), "0"),
    DisplayName("SP1 Markup Amount")>
    Public Property SellingPrice1MarkupAmount As Decimal
        Get
            Return _SellingPrice1MarkupAmount
        End Get
        Set(value As Decimal)
            _SellingPrice1MarkupAmount = value
        End Set
    End Property

    Private _SellingPrice1MarkupAmount As Decimal

    <System.ComponentModel.Description("SP1 Add Freight"),
    DefaultValue(True),
    DisplayName("SP1 Add Freight")>
    Public Property SellingPrice1AddFreight As Boolean
        Get
            Return _SellingPrice1AddFreight
        End Get
        Set(value As Boolean)
            _SellingPrice1AddFreight = value
        End Set
    End Property

    Private _SellingPrice1AddFreight As Boolean


    ''' <summary>
    ''' When True, per its description, SP1 is written only when the stock card is first created;
    ''' this class only stores the flag.
    ''' </summary>
    <System.ComponentModel.Description("SP1 will only be updated the first time the stock card is created"),
    DefaultValue(False),
    DisplayName("SP1 Update Only on Insert")>
    Public Property SellingPrice1UpdateOnlyOnInsert As Boolean
        Get
            Return _SellingPrice1UpdateOnlyOnInsert
        End Get
        Set(value As Boolean)
            _SellingPrice1UpdateOnlyOnInsert = value
        End Set
    End Property

    Private _SellingPrice1UpdateOnlyOnInsert As Boolean


    ''' <summary>
    ''' One switch covering the selling prices, protected margin and standard cost together, per its
    ''' description; it defaults to True in both the constructor and the attribute.
    ''' </summary>
    <System.ComponentModel.Description("When false, calculation of SP1, SP2, Protected Margin and Std. Cost will be skipped and they will NOT be updated into the stock card."),
    DefaultValue(True),
    DisplayName("Calculate SPs, Protected Margin and Std. Cost")>
    Public Property CalculateSPAndStdCost As Boolean
        Get
            Return _CalculateSPAndStdCost
        End Get
        Set(value As Boolean)
            _CalculateSPAndStdCost = value
        End Set
    End Property

    Private _CalculateSPAndStdCost As Boolean

    ''' <summary>
    ''' Setter accepts any member; its default comes from K_SP2CalculatedOn_Default through the
    ''' ShouldSerialize and Reset methods below.
    ''' </summary>
    <System.ComponentModel.Description("On which Zalleto Price the SP2 will be calculated."),
     DisplayName("SP2 Calculated On")>
    Public Property SP2CalculatedOn As enumZalletoPrice
        Get
            Return _SP2CalculatedOn
        End Get
        Set(value As enumZalletoPrice)
            _SP2CalculatedOn = value
        End Set
    End Property

    ''' <summary>
    ''' Reseller is SP2's default.
    ''' </summary>
    Private K_SP2CalculatedOn_Default As enumZalletoPrice = enumZalletoPrice.Reseller
    Private _SP2CalculatedOn As enumZalletoPrice

    ''' <summary>
    ''' VS Designer will call this method to determine
    ''' if the value should be serialized in designed code.
    ''' </summary>
    Public Function ShouldSerializeSP2CalculatedOn() As Boolean
        Return Not SP2CalculatedOn = K_SP2CalculatedOn_Default
    End Function
    ''' <summary>
    ''' VS Designer will call this method when
    ''' "Reset" is selected from the right-click context menu
    ''' in the "property browser."  This allows us to restore
    ''' the default value.
    ''' </summary>
    Public Sub ResetSP2CalculatedOn()
        _SP2CalculatedOn = K_SP2CalculatedOn_Default
    End Sub

    <System.ComponentModel.Description("SP2 Markup Percentage"),
     DefaultValue(GetType(Decimal), "0"),
     DisplayName("SP2 Markup Percentage")>
    Public Property SellingPrice2MarkupPerc As Decimal
        Get
            Return _SellingPrice2MarkupPerc
        End Get
        Set(value As Decimal)
            _SellingPrice2MarkupPerc = value
        End Set
    End Property

    Private _SellingPrice2MarkupPerc As Decimal


    <System.ComponentModel.Description("SP2 Markup Amount"),
    DefaultValue(GetType(Decimal), "0"),
    DisplayName("SP2 Markup Amount")>
    Public Property SellingPrice2MarkupAmount As Decimal
        Get
            Return _SellingPrice2MarkupAmount
        End Get
        Set(value As Decimal)
            _SellingPrice2MarkupAmount = value
        End Set
    End Property

    Private _SellingPrice2MarkupAmount As Decimal

    <System.ComponentModel.Description("SP2 Add Freight"),
    DefaultValue(True),
    DisplayName("SP2 Add Freight")>
    Public Property SellingPrice2AddFreight As Boolean
        Get
            Return _SellingPrice2AddFreight
        End Get
        Set(value As Boolean)
            _SellingPrice2AddFreight = value
        End Set
    End Property

    Private _SellingPrice2AddFreight As Boolean

    <System.ComponentModel.Description("SP2 will only be updated the first time the stock card is created"),
    DefaultValue(False),
    DisplayName("SP2 Update Only on Insert")>
    Public Property SellingPrice2UpdateOnlyOnInsert As Boolean
        Get
            Return _SellingPrice2UpdateOnlyOnInsert
        End Get
        Set(value As Boolean)
            _SellingPrice2UpdateOnlyOnInsert = value
        End Set
    End Property

    Private _SellingPrice2UpdateOnlyOnInsert As Boolean


    <System.ComponentModel.Description("On which Zalleto Price the SP3 will be calculated."),
     DisplayName("SP3 Calculated On")>
    Public Property SP3CalculatedOn As enumZalletoPrice
        Get
            Return _SP3CalculatedOn
        End Get
        Set(value As enumZalletoPrice)
            _SP3CalculatedOn = value
        End Set
    End Property

    ''' <summary>
    ''' SP3 defaults to NULL, so a new object does not persist SP3CalculatedOn until a real source
    ''' price is picked.
    ''' </summary>
    Private K_SP3CalculatedOn_Default As enumZalletoPrice = enumZalletoPrice.NULL
    Private _SP3CalculatedOn As enumZalletoPrice

    ''' <summary>
    ''' VS Designer will call this method to determine
    ''' if the value should be serialized in designed code.
    ''' </summary>
    Public Function ShouldSerializeSP3CalculatedOn() As Boolean
        ' For SP3 the default is NULL, so any real source price such as Dealer makes this return
        ' True.
        Return Not SP3CalculatedOn = K_SP3CalculatedOn_Default
    End Function
    ''' <summary>
    ''' VS Designer will call this method when
    ''' "Reset" is selected from the right-click context menu
    ''' in the "property browser."  This allows us to restore
    ''' the default value.
    ''' </summary>
    Public Sub ResetSP3CalculatedOn()
        _SP3CalculatedOn = K_SP3CalculatedOn_Default
    End Sub


    <System.ComponentModel.Description("SP3 Markup Percentage"),
     DefaultValue(GetType(Decimal), "0"),
     DisplayName("SP3 Markup Percentage")>
    Public Property SellingPrice3MarkupPerc As Decimal
        Get
            Return _SellingPrice3MarkupPerc
        End Get
        Set(value As Decimal)
            _SellingPrice3MarkupPerc = value
        End Set
    End Property

    Private _SellingPrice3MarkupPerc As Decimal


    <System.ComponentModel.Description("SP3 Markup Amount"),
    DefaultValue(GetType(Decimal), "0"),
    DisplayName("SP3 Markup Amount")>
    Public Property SellingPrice3MarkupAmount As Decimal
        Get
            Return _SellingPrice3MarkupAmount
        End Get
        Set(value As Decimal)
            _SellingPrice3MarkupAmount = value
        End Set
    End Property

    Private _SellingPrice3MarkupAmount As Decimal

    <System.ComponentModel.Description("SP3 Add Freight"),
    DefaultValue(True),
    DisplayName("SP3 Add Freight")>
    Public Property SellingPrice3AddFreight As Boolean
        Get
            Return _SellingPrice3AddFreight
        End Get
        Set(value As Boolean)
            _SellingPrice3AddFreight = value
        End Set
    End Property

    Private _SellingPrice3AddFreight As Boolean

    <System.ComponentModel.Description("SP3 will only be updated the first time the stock card is created"),
    DefaultValue(False),
    DisplayName("SP3 Update Only on Insert")>
    Public Property SellingPrice3UpdateOnlyOnInsert As Boolean
        Get
            Return _SellingPrice3UpdateOnlyOnInsert
        End Get
        Set(value As Boolean)
            _SellingPrice3UpdateOnlyOnInsert = value
        End Set
    End Property

    Private _SellingPrice3UpdateOnlyOnInsert As Boolean


    ''' <summary>
    ''' Same shape as SP3CalculatedOn; no check is made on the chosen source price.
    ''' </summary>
    <System.ComponentModel.Description("On which Zalleto Price the SP4 will be calculated."),
     DisplayName("SP4 Calculated On")>
    Public Property SP4CalculatedOn As enumZalletoPrice
        Get
            Return _SP4CalculatedOn
        End Get
        Set(value As enumZalletoPrice)
            _SP4CalculatedOn = value
        End Set
    End Property

    ''' <summary>
    ''' Like SP3, SP4 starts at NULL.
    ''' </summary>
    Private K_SP4CalculatedOn_Default As enumZalletoPrice = enumZalletoPrice.NULL
    Private _SP4CalculatedOn As enumZalletoPrice

    ''' <summary>
    ''' VS Designer will call this method to determine
    ''' if the value should be serialized in designed code.
    ''' </summary>
    Public Function ShouldSerializeSP4CalculatedOn() As Boolean
        Return Not SP4CalculatedOn = K_SP4CalculatedOn_Default
    End Function
    ''' <summary>
    ''' VS Designer will call this method when
    ''' "Reset" is selected from the right-click context menu
    ''' in the "property browser."  This allows us to restore
    ''' the default value.
    ''' </summary>
    Public Sub ResetSP4CalculatedOn()
        ' Restores NULL, the SP4 default.
        _SP4CalculatedOn = K_SP4CalculatedOn_Default
    End Sub


    <System.ComponentModel.Description("SP4 Markup Percentage"),
     DefaultValue(GetType(Decimal), "0"),
     DisplayName("SP4 Markup Percentage")>
    Public Property SellingPrice4MarkupPerc As Decimal
        Get
            Return _SellingPrice4MarkupPerc
        End Get
        Set(value As Decimal)
            _SellingPrice4MarkupPerc = value
        End Set
    End Property

    Private _SellingPrice4MarkupPerc As Decimal


    <System.ComponentModel.Description("SP4 Markup Amount"),
    DefaultValue(GetType(Decimal), "0"),
    DisplayName("SP4 Markup Amount")>
    Public Property SellingPrice4MarkupAmount As Decimal
        Get
            Return _SellingPrice4MarkupAmount
        End Get
        Set(value As Decimal)
            _SellingPrice4MarkupAmount = value
        End Set
    End Property

    Private _SellingPrice4MarkupAmount As Decimal

    <System.ComponentModel.Description("SP4 Add Freight"),
    DefaultValue(True),
    DisplayName("SP4 Add Freight")>
    Public Property SellingPrice4AddFreight As Boolean
        Get
            Return _SellingPrice4AddFreight
        End Get
        Set(value As Boolean)
            _SellingPrice4AddFreight = value
        End Set
    End Property

    Private _SellingPrice4AddFreight As Boolean


    ''' <summary>
    ''' Same insert-only flag as the other selling prices, False by default.
    ''' </summary>
    <System.ComponentModel.Description("SP4 will only be updated the first time the stock card is created"),
    DefaultValue(False),
    DisplayName("SP4 Update Only on Insert")>
    Public Property SellingPrice4UpdateOnlyOnInsert As Boolean
        Get
            Return _SellingPrice4UpdateOnlyOnInsert
        End Get
        Set(value As Boolean)
            _SellingPrice4UpdateOnlyOnInsert = value
        End Set
    End Property

    Private _SellingPrice4UpdateOnlyOnInsert As Boolean

    ''' <summary>
    ''' The grid and any list showing these objects use this text to tell brand settings apart.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' A non-empty Name is returned as is; for example, Name "X" is shown as X.
        If Not _Name.IsNullOrEmpty Then
            Return _Name
        End If
        ' Fixed label for the instance whose blank Name marks the fallback settings, per the Name
        ' description.
        Return "{Default for non Brand}"
    End Function


End Class
