INSERT INTO LIC_EXP_MESSAGE VALUES ('15', 'Licence expiring', 'Your licence ends in 15 days: renew it from the store.', 1);
INSERT INTO LIC_EXP_MESSAGE VALUES ('30', 'Renewal reminder', 'Your licence ends in 30 days.', 0);
INSERT INTO MED_SHOP_MAST VALUES ('SAMPLE', 'AB12-CD34-EF56', '”¡†v~„', 1);
