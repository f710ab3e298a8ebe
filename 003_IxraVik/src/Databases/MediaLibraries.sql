-- The albums: a small cover, and the IDs of the big covers of AlbumsCovers joined by "*".
CREATE TABLE Albums (Artist TEXT COLLATE NOCASE, Title TEXT COLLATE NOCASE, Cover BLOB, CoversIDs TEXT);
