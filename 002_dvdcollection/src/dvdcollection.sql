CREATE TABLE tblTitles (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcLocalTitle TEXT(255), nvcOriginalTitle TEXT(255), ntxDescription MEMO, nvcDirector TEXT(255), intDirector LONG, intProductionYear LONG, datDVDRelease DATETIME, intRating LONG, intRuntime LONG, intGenre LONG, nvcFolder TEXT(255), nvcCover TEXT(255), intCoverWidth LONG, intCoverHeight LONG, nvcUrl TEXT(255), nvcTrailerUrl TEXT(255), bitOnline BIT, intOfflineNumber LONG, nvcTagLine TEXT(255), bitWatched BIT, intCertification LONG, nvcCertificationCause TEXT(255));
CREATE TABLE tblGenres (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255));
CREATE TABLE tblDirectors (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255), nvcUrl TEXT(255), nvcImage TEXT(255), nvcImageUrl TEXT(255), intImageWidth LONG DEFAULT 0, intImageHeight LONG DEFAULT 0);
CREATE TABLE tblActors (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255), nvcUrl TEXT(255), nvcImage TEXT(255), nvcImageUrl TEXT(255), intImageWidth LONG DEFAULT 0, intImageHeight LONG DEFAULT 0);
CREATE TABLE tblTitleActor (intTitle LONG, intActor LONG);
CREATE TABLE tblCertifications (intID COUNTER CONSTRAINT PrimaryKey PRIMARY KEY, nvcName TEXT(255));
CREATE TABLE tblDatabase (intVersion LONG);
INSERT INTO tblDatabase (intVersion) VALUES (4);
