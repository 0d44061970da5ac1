CREATE TABLE IF NOT EXISTS EdgeQueue (RecordNo INTEGER PRIMARY KEY AUTOINCREMENT, AccountID TEXT, Source TEXT, UID TEXT,
  DateAdded DATETIME, MessageDate DATETIME, ValidateActionID TEXT, ValidateInputFieldsXML TEXT,
  ValidateConfirmationMessage TEXT NOT NULL DEFAULT '', ValidateExpires DATETIME, Processed INTEGER, Mime TEXT);
