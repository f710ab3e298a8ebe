-- The albums' big covers.
CREATE TABLE AlbumCovers (CoverID INTEGER PRIMARY KEY, Cover BLOB);
