-- Tables read by CRMModule (src/CRMModule.vb) and CPreferences.
CREATE TABLE Members (
  MemberID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  MemberCode VARCHAR(50) NOT NULL,
  MemberFirstName VARCHAR(100),
  MemberLastName VARCHAR(100),
  MemberEmail VARCHAR(200),
  MemberAddress1 VARCHAR(200),
  MemberAddress2 VARCHAR(200),
  MemberCity VARCHAR(100),
  MemberProvince INT NOT NULL DEFAULT 0,
  MemberZipCode VARCHAR(20),
  MemberTelephone VARCHAR(50),
  MemberMobile VARCHAR(50),
  MemberBirthDay DATE NULL,
  MemberExpiration DATE NULL,
  MemberGender INT NOT NULL DEFAULT 0,
  MemberGroupID INT NOT NULL DEFAULT 0,
  MemberAdditional TEXT,
  InputDate DATETIME NULL,
  UpdateDate DATETIME NULL,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE MemberGroup (
  MemberGroupID INT NOT NULL PRIMARY KEY,
  MemberGroupName VARCHAR(100) NOT NULL,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE Provinces (
  ProvinceID INT NOT NULL PRIMARY KEY,
  ProvinceName VARCHAR(100) NOT NULL,
  LangID INT NULL
);

-- UDDTypeID: 1 text, 2 numeric, 3/4 option or check box, 5 date
CREATE TABLE UserDefineData (
  UDDID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UDDName VARCHAR(100) NOT NULL,
  UDDTypeID INT NOT NULL,
  UDDPropID INT NOT NULL DEFAULT 1,
  MemberOrStaff INT NOT NULL DEFAULT 1,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE UserDefineValue (
  UDDID INT NOT NULL,
  MemberStaffID INT NOT NULL,
  MemberOrStaff INT NOT NULL DEFAULT 1,
  HistoryGroupID INT NOT NULL DEFAULT 0,
  OptionID INT NOT NULL DEFAULT 0,
  UDVText VARCHAR(255),
  UDVValue DECIMAL(18,4),
  UDVDate DATE NULL
);

CREATE TABLE UserDefineOption (
  UDDID INT NOT NULL,
  OptionID INT NOT NULL,
  OptionName VARCHAR(100) NOT NULL,
  PRIMARY KEY (UDDID, OptionID)
);

CREATE TABLE MemberSearchColumn (
  StaffID INT NOT NULL,
  DataType INT NOT NULL,
  UDDID INT NOT NULL,
  Ordering INT NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffID, UDDID)
);

CREATE TABLE VoucherDetail (
  VoucherTypeID INT NOT NULL PRIMARY KEY,
  VoucherTypeName VARCHAR(100) NOT NULL,
  TypeID INT NOT NULL,
  Activated INT NOT NULL DEFAULT 0,
  SoldVoucher INT NOT NULL DEFAULT 0,
  ExpireDate DATE NULL,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE Vouchers (
  VoucherID INT NOT NULL PRIMARY KEY,
  VoucherTypeID INT NOT NULL,
  Used INT NOT NULL DEFAULT 0
);

CREATE TABLE VoucherRange (
  VoucherTypeID INT NOT NULL,
  StartNumber INT NOT NULL,
  EndNumber INT NOT NULL
);

-- HeadOrBranch: 1 head office
CREATE TABLE Property (
  PropertyID INT NOT NULL PRIMARY KEY,
  HeadOrBranch INT NOT NULL DEFAULT 0
);

-- SearchMember reads the settings of property 1.
INSERT INTO Property (PropertyID, HeadOrBranch) VALUES (1, 0);
