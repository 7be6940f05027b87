-- The example site: three items, an evening price list for popcorn and a promotion on drinks.
INSERT INTO tblItem_Class VALUES ('DRINK');
INSERT INTO tblItem VALUES ('COLA', 'DRINK', 3.00, 'A', 'Y', 'I');
INSERT INTO tblItem VALUES ('POP', NULL, 5.00, 'A', 'Y', 'I');
INSERT INTO tblItem VALUES ('WATER', 'DRINK', 2.00, 'A', 'Y', 'I');
INSERT INTO tblPriceListHeader VALUES ('ALLDAY', 'A', '2000-01-01', '2099-12-31', 0, 0, 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y');
INSERT INTO tblPriceListDetails VALUES ('ALLDAY', 'POP', 4.50, 'A');
INSERT INTO tblPromotionHeader VALUES ('DRINKS', 'A', 'S', 'N', 'N', '2000-01-01', '2099-12-31', 0, 0, 'Y', 'Y', 'Y', 'Y', 'Y', 'Y', 'Y');
INSERT INTO tblPromotionDetails VALUES ('DRINKS', NULL, 'DRINK', 'A', NULL, 0, 0.50, 'DRK', 'Y');
