-- The SDK's own tables, as the stand-ins in stubs/ read them.
CREATE TABLE Common_DataPLAN_Bank (Id INTEGER PRIMARY KEY, NameComplete TEXT NOT NULL DEFAULT '');
CREATE TABLE Feature_Entity_Default (EntityName TEXT NOT NULL, IdFeature INTEGER NOT NULL, IdType INTEGER NOT NULL,
  PRIMARY KEY (EntityName, IdFeature));
