-- The example's deal rows as the point-of-sale reads them: components with their groups, then headers.
-- COMBO: a popcorn for 4.00 and any drink at half price, every day.
CREATE TABLE Components (PromotionH_strCode, PromotionDG_intID, PromotionDG_intGroupNo, PromotionDG_strType,
    PromotionDG_intMinimumRequired, PromotionDG_intMaximumAvailable, PromotionDG_strRequiresMinimumSpend, PromotionDG_curMinimumSpend,
    PromotionDG_strListComment, PromotionD_intID, PromotionT_intID, Promotion_strPromoType, Promotion_curPrice, Promotion_curPriceOff,
    Promotion_curDiscount, Item_curRetailPrice, DiscountItemId, Item_strItemId, Class_strCode, PromotionD_strItemDiscCode,
    Film_strCode, PGroup_strCode, TType_strCode, Format_strCode, Promotion_strRptCode);
INSERT INTO Components VALUES ('COMBO', 1, 1, 'C', 1, 1, 'N', 0, 'Popcorn', 11, 0, '1', 4.00, 0, 0, 0, NULL, 'POP', NULL, NULL, NULL, NULL, NULL, NULL, 'CMB');
INSERT INTO Components VALUES ('COMBO', 2, 2, 'C', 1, 1, 'N', 0, 'Drink', 12, 0, '3', 0, 0, 50, 0, NULL, NULL, 'DRINK', NULL, NULL, NULL, NULL, NULL, 'CMB');
CREATE TABLE Headers (PromotionH_strCode, PromotionH_strDescription, PromotionH_strShortDesc, PromotionH_dtmEffectiveFrom,
    PromotionH_dtmEffectiveTo, PromotionH_strExcludeItemsInPackages, PromotionH_strExclTicketsInPackages, PromotionH_intLimitPerOrder,
    PromotionH_strLoyaltyRecogCode, PromotionH_intStartTime, PromotionH_intEndTime, PromotionH_strSunday, PromotionH_strMonday,
    PromotionH_strTuesday, PromotionH_strWednesday, PromotionH_strThursday, PromotionH_strFriday, PromotionH_strSaturday,
    PromotionH_strExclusiveTo, VC_strVoucherControlId, PromotionH_strValidateOnline, PromotionH_strCheckBCodeUnique,
    PromotionH_strBarcodeUniquePerOrder, PromotionH_intBarcodeLength, PromotionH_strBarcodeSerialPosn, PromotionH_strChecksumCode, PayGrp_strCode);
INSERT INTO Headers VALUES ('COMBO', 'Popcorn and a drink', 'Combo', NULL, NULL, 'N', 'N', 0, NULL, 0, 0, 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y',
    NULL, NULL, 'N', 'N', 'N', 0, NULL, NULL, NULL);
