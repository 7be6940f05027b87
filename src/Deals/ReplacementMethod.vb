' Enumerates three replacement choices: lowest savings, highest savings or highest margin.
Namespace Deals

  Public Enum ReplacementMethod
    LowestSavings
    HighestSavings
    HighestMargin
  End Enum

End Namespace
