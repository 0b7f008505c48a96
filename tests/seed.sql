-- Rows for the tests; dates that the rules compare with today are relative to it.
INSERT INTO MemberGroup VALUES (1, 'Staff', 0), (2, 'Gold', 0), (3, 'Silver', 0);
INSERT INTO Provinces VALUES (1, 'Bangkok', 1), (2, 'Chiang Mai', 1);
INSERT INTO Members (MemberID, MemberCode, MemberFirstName, MemberLastName, MemberEmail, MemberAddress1, MemberAddress2, MemberCity, MemberProvince, MemberZipCode, MemberTelephone, MemberMobile, MemberBirthDay, MemberExpiration, MemberGender, MemberGroupID, MemberAdditional, InputDate, UpdateDate, Deleted) VALUES
 (1, 'M001', 'Anna', 'Smith', 'anna@example.com', '1 Main Road', 'Floor 2', 'Springfield', 1, '10100', '021111', '0811111111', '1990-05-20', CURDATE() + INTERVAL 10 DAY, 2, 2, 'VIP', '2020-01-02', NOW(), 0),
 (2, 'M002', 'Bob', 'Jones', 'bob<at>example', NULL, NULL, 'Shelbyville', 2, NULL, NULL, NULL, '1985-02-10', CURDATE() - INTERVAL 5 DAY, 1, 3, NULL, NULL, NULL, 0),
 (3, 'M003', 'Carl', 'Brown', NULL, NULL, NULL, NULL, 0, NULL, '023333', '0833333333', NULL, NULL, 1, 2, NULL, '2021-06-01', NOW(), 0),
 (4, 'M004', 'Dana', 'White', NULL, NULL, NULL, NULL, 0, NULL, NULL, '0844444444', NULL, NULL, 2, 2, NULL, NULL, NOW(), 1),
 (5, 'M005', 'Eve', 'Black', NULL, NULL, NULL, NULL, 0, NULL, NULL, '0855555555', NULL, NULL, 2, 1, NULL, NULL, NOW(), 0);
INSERT INTO UserDefineData (UDDID, UDDName, UDDTypeID, UDDPropID, MemberOrStaff, Deleted) VALUES
 (1, 'Hobby', 3, 1, 1, 0), (2, 'Points', 2, 1, 1, 0), (3, 'Joined Club', 5, 1, 1, 0),
 (4, 'Nickname', 1, 1, 1, 0), (5, 'Old Field', 3, 1, 1, 1), (6, 'Colour', 4, 3, 1, 0), (7, 'Visits', 2, 1, 1, 0);
INSERT INTO UserDefineOption VALUES (1, 1, 'Golf'), (1, 2, 'Chess'), (6, 1, 'Red'), (6, 2, 'Blue');
INSERT INTO UserDefineValue (UDDID, MemberStaffID, OptionID, UDVText, UDVValue, UDVDate) VALUES
 (1, 1, 1, NULL, NULL, NULL), (1, 2, 2, NULL, NULL, NULL), (2, 1, 0, NULL, 150, NULL), (2, 2, 0, NULL, 50, NULL),
 (3, 1, 0, NULL, NULL, '2021-03-15'), (3, 3, 0, NULL, NULL, '2019-07-01'), (4, 1, 0, 'Annie', NULL, NULL),
 (6, 3, 1, NULL, NULL, NULL), (6, 3, 2, NULL, NULL, NULL), (7, 1, 0, NULL, 3, NULL);
INSERT INTO MemberSearchColumn VALUES (1, 1, 1, 1), (1, 2, 2, 1), (1, 3, 3, 1), (3, 1, 1, 1), (3, 1, 6, 2), (3, 2, 2, 1), (3, 2, 7, 2);
INSERT INTO VoucherDetail VALUES
 (10, 'Birthday Coupon', 4, 1, 0, CURDATE() + INTERVAL 30 DAY, 0), (11, 'Expired Coupon', 4, 1, 0, CURDATE() - INTERVAL 1 DAY, 0),
 (12, 'Sold Coupon', 5, 1, 1, NULL, 0), (13, 'Gift Voucher', 1, 1, 0, NULL, 0), (14, 'Welcome Coupon', 5, 1, 0, NULL, 0);
INSERT INTO Vouchers VALUES (100, 10, 1), (101, 10, 0), (102, 10, 1);
INSERT INTO VoucherRange VALUES (10, 100, 199);
