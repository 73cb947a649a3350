-- Users and cardex tables of the Web API (SQLite). password holds the SHA-256 of the
-- password in lowercase hex; valid 0 marks an inactive user.
CREATE TABLE IF NOT EXISTS users (
    userid INTEGER PRIMARY KEY AUTOINCREMENT,
    user TEXT NOT NULL UNIQUE,
    password TEXT NOT NULL,
    valid INTEGER NOT NULL DEFAULT 1
);

-- One row per authorization; kind: 1 unauthorized, 2 forbidden, 3 accepted.
CREATE TABLE IF NOT EXISTS cardex (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    fecha TEXT NOT NULL,
    path TEXT,
    method TEXT,
    status INTEGER,
    statustext TEXT,
    ip TEXT,
    token TEXT,
    kind INTEGER
);
