CREATE TABLE teamInfo (tag TEXT, valor TEXT, type TEXT, team TEXT, primaryK TEXT, idplay INTEGER);
