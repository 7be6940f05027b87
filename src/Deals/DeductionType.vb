' Enumerates deduction kinds: none, fixed value, or fixed or variable amount or percent off.
Namespace Deals
  Public Enum DeductionType

    None = 0
    FixedValue = 1
    FixedValueOff = 2
    FixedPercentOff = 3
    VariableValueOff = 4
    VariablePercentOff = 5

  End Enum

End Namespace
