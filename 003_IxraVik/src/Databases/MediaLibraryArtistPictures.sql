-- The artists' pictures, each a source of MediaLibraryArtistPicturesSources.
CREATE TABLE ArtistPictures (Artist TEXT COLLATE NOCASE, SourceID INTEGER);
