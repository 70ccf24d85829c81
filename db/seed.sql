-- Sydavia seed data: lookup rows and one master admin (admin@sydavia.local; password stored as Base64(SHA-512(UTF-8(salt & password))))
USE sydavia;

INSERT IGNORE INTO user_types (id, type_name) VALUES
  (1, 'Master admin'),
  (3, 'Library user'),
  (4, 'ASM');

INSERT IGNORE INTO document_types (id, name, active) VALUES
  (1, 'Brochures', 1),
  (2, 'Price Guides', 1),
  (3, 'Forms', 1),
  (4, 'Technical Information', 1),
  (5, 'Miscellaneous', 1);

INSERT IGNORE INTO product_families (id, name, active, lock_timestamp, lock_user_id) VALUES
  (20, 'Sydavia', 1, NULL, 0),
  (21, 'Oblavik', 1, NULL, 0),
  (22, 'Kitchen Makers', 1, NULL, 0);

INSERT IGNORE INTO postcode_lookup (id, postcode_districts, town, county) VALUES
  (1, 'LS1', 'Leeds', 'West Yorkshire'),
  (2, 'HG1', 'Harrogate', 'North Yorkshire'),
  (3, 'YO1', 'York', 'North Yorkshire'),
  (4, 'M1', 'Manchester', 'Greater Manchester'),
  (5, 'EH1', 'Edinburgh', 'City of Edinburgh'),
  (6, 'BT1', 'Belfast', 'County Antrim'),
  (7, 'SW1A', 'London', 'Greater London');

INSERT IGNORE INTO user_base (id, user_type, retailer_id, active, first_name, surname, email, password, salt, reset_token, reset_request_timestamp, auto_login_key, session_id, login_timestamp, generic_user, asm_number, retailer_web_report, lock_timestamp, lock_user_id) VALUES
  (1, 1, 0, 1, 'Site', 'Admin', 'admin@sydavia.local', 'mNB5T94zLexspMDeZ2f5jAmSHRX03dosP3i7/utUFEm+P+ruJgUj4w5Y1pbv/HLvl3qmtvEWHc2wEQ4hXaj/Kg==', 'y6BWZEStnz+82BZ/1IMLfEZ33IePGe3HGIB6Ehp0pTW4a/kLtFEJ0NEqpmw3xYRnrp24xLkvziYwTPdm/cK98A==', '', NULL, NULL, NULL, NULL, 0, 0, 0, NULL, 0);
