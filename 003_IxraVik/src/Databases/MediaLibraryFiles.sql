-- The media library's files, by title.
CREATE TABLE Songs (Title TEXT COLLATE NOCASE, Artist TEXT COLLATE NOCASE, Album TEXT COLLATE NOCASE, Lyrics TEXT);
