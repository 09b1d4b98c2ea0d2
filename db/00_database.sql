-- The program's database and the account it connects with (connection strings point at 127.0.0.1).
CREATE DATABASE IF NOT EXISTS dratavia CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;

CREATE USER IF NOT EXISTS 'dratavia'@'localhost' IDENTIFIED BY 'dratavia';
CREATE USER IF NOT EXISTS 'dratavia'@'127.0.0.1' IDENTIFIED BY 'dratavia';
GRANT ALL PRIVILEGES ON dratavia.* TO 'dratavia'@'localhost';
GRANT ALL PRIVILEGES ON dratavia.* TO 'dratavia'@'127.0.0.1';
-- The database that the setup console's tests (tests/Portal/SetupConsoleTests.vb) make anew, empty, for each setup.
GRANT ALL PRIVILEGES ON dratavia_setuptest.* TO 'dratavia'@'localhost';
GRANT ALL PRIVILEGES ON dratavia_setuptest.* TO 'dratavia'@'127.0.0.1';
FLUSH PRIVILEGES;
