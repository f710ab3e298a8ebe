-- Songs' lyrics, and their timelines: the lines shown from their start times ("hh:mm:ss"), per
-- type (audio, video, general, or a type such as "live" named in brackets in the file name).
CREATE TABLE Songs (SongID INTEGER PRIMARY KEY, Title TEXT COLLATE NOCASE, Tag TEXT COLLATE NOCASE);
CREATE TABLE Lyrics (SongID INTEGER, LyricsText TEXT);
CREATE TABLE Timeline (SongID INTEGER, Typ TEXT, TimeStart TEXT, Lyrics TEXT);
