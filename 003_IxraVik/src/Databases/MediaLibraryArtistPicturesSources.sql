-- The pictures' image data.
CREATE TABLE Sources (SourceID INTEGER PRIMARY KEY, SourceData BLOB);
