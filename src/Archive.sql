-- The library's archive: supplier records, their history and their attribute values.
CREATE TABLE Entity (Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, NameComplete TEXT, AddressComplete TEXT,
  DateBirth DATETIME, FiscalCode TEXT, PIVA TEXT, PhoneHome TEXT, PhoneOffice TEXT, PhoneMobile TEXT, PhoneFax TEXT,
  Email TEXT, Web TEXT, IdBank INTEGER, IsTrashed BOOLEAN);
CREATE TABLE Entity_History (Id INTEGER, Name TEXT, NameComplete TEXT, AddressComplete TEXT,
  DateBirth DATETIME, FiscalCode TEXT, PIVA TEXT, PhoneHome TEXT, PhoneOffice TEXT, PhoneMobile TEXT, PhoneFax TEXT,
  Email TEXT, Web TEXT, IdBank INTEGER, IsTrashed BOOLEAN, HistoryIdAction INTEGER, HistoryDate DATETIME);
CREATE TABLE Entity_Feature (IdEntity INTEGER, IdFeature INTEGER, FeatureValue TEXT, PRIMARY KEY (IdEntity, IdFeature));
