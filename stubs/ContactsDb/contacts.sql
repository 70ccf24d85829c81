-- Data of the stand-in for the external SQL Server (stubs/ContactsDb): the contacts behind its view
-- Vw12ContactDetails, in a MariaDB database of their own. start.sh loads this the first time.
CREATE DATABASE IF NOT EXISTS external_sydavia CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS external_sydavia.Vw12ContactDetails (
  `Key` BIGINT NOT NULL PRIMARY KEY,
  UID CHAR(36) NULL,
  Title VARCHAR(50) NULL,
  FirstName VARCHAR(100) NULL,
  Surname VARCHAR(100) NULL,
  OptIn TINYINT UNSIGNED NULL,
  OptInDate DATETIME NULL,
  email VARCHAR(255) NULL
) ENGINE=InnoDB;
-- 1812001885 and 1812001884 are the test contacts (Alex and Sam) that GDPR.aspx resets.
INSERT IGNORE INTO external_sydavia.Vw12ContactDetails VALUES
  (1812001885, 'bed34453-f86b-46da-99e5-efaaff61846e', 'Mr', 'Alex', 'Tester', 0, NULL, 'alex.tester@example.com'),
  (1812001884, 'c04f0ae0-9bc2-4102-bf38-f0a41ac9d47b', 'Ms', 'Sam', 'Tester', 0, NULL, 'sam.tester@example.com'),
  (1812001001, '3f1c2a9e-5b7d-4e21-9a0c-6d4e8b2f1a37', 'Mrs', 'Helen', 'Baxter', 1, '2024-03-14 09:12:45', 'helen.baxter@example.com'),
  (1812001002, NULL, 'Mr', 'Owen', 'Carlisle', 2, '2024-05-02 17:40:03', 'owen.carlisle@example.com'),
  (1812001003, '8a6e4f10-2c3b-47d9-b5e1-0f9a7c3d2e64', NULL, 'Priya', 'Dalton', NULL, NULL, NULL);
