-- Stand-in for the point-of-sale (PDV) SQL Server database: the plainest schema that
-- LordaTec_Dll reads, with a little sample data for yesterday and today.
-- Make it with: sqlite3 bin/pdv.db < stubs/pdv.sql
CREATE TABLE IF NOT EXISTS Tickets (
    Establecimiento TEXT NOT NULL,
    Ticket INTEGER NOT NULL,
    Fecha TEXT NOT NULL,            -- yyyy-MM-dd HH:mm:ss, hora local
    Total NUMERIC NOT NULL,
    Cancelado INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (Establecimiento, Ticket)
);

INSERT INTO Tickets VALUES ('999', 1, datetime('now', 'localtime', '-1 day'), 120.50, 0);
INSERT INTO Tickets VALUES ('999', 2, datetime('now', 'localtime', '-1 day'), 80.00, 1);
INSERT INTO Tickets VALUES ('999', 3, datetime('now', 'localtime'), 45.25, 0);
INSERT INTO Tickets VALUES ('101', 1, datetime('now', 'localtime', '-1 day'), 300.00, 0);
