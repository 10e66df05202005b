-- Seed of the SQL Server stand-in: the tables and columns that the game-server queries and
-- Install use (Install adds the DALBEREN*/SCFPCPoints columns), and one procedure for EXEC.
CREATE TABLE Character (
    AccountID varchar(10) NOT NULL,
    Name varchar(10) NOT NULL PRIMARY KEY,
    cLevel int NOT NULL DEFAULT 1
);

CREATE TABLE MEMB_INFO (
    memb___id varchar(10) NOT NULL PRIMARY KEY,
    memb_name varchar(10) NOT NULL DEFAULT ''
);

-- EXEC SCFAddPCPoints 'Name', Points adds Points to that character's SCFPCPoints. SQLite has no
-- procedures: the stand-in runs EXEC as an insert into this view, and the trigger does the work.
CREATE VIEW SCFAddPCPoints AS SELECT '' AS Name, 0 AS Points WHERE 0;

CREATE TRIGGER SCFAddPCPoints_Run INSTEAD OF INSERT ON SCFAddPCPoints
BEGIN
    UPDATE Character SET SCFPCPoints = SCFPCPoints + NEW.Points WHERE Name = NEW.Name;
END;
