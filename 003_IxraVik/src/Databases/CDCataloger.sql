-- The catalogued audio CDs' tracks.
CREATE TABLE CDAudioTracks (Title TEXT COLLATE NOCASE, Lyrics TEXT);
