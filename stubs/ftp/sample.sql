-- A sample installation at version 1.0, with version 1.1 pending on the vendor's side.
INSERT INTO Master.facility (currentVersion) VALUES ('1.0');
INSERT INTO codes.versions (versionNumber) VALUES ('1.0'), ('1.1');
