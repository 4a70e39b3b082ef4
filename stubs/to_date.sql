-- Stand-in for Oracle's TO_DATE(text, mask), which MariaDB lacks in sql_mode=ORACLE.
-- Translates the Oracle mask tokens (YYYY, MM, DD, HH24, HH, MI, SS, AM/PM; any case)
-- to a STR_TO_DATE format and returns a DATE (DATETIME in Oracle mode).
SET sql_mode = 'ORACLE';
DELIMITER //
CREATE OR REPLACE FUNCTION to_date(s VARCHAR2, f VARCHAR2) RETURN DATE DETERMINISTIC AS
  m VARCHAR2(100) := UPPER(f);
BEGIN
  m := REPLACE(m, 'YYYY', '%Y');
  m := REPLACE(m, 'HH24', '%H');
  m := REPLACE(m, 'HH12', '%h');
  m := REPLACE(m, 'HH', '%h');
  m := REPLACE(m, 'MI', '%i');
  m := REPLACE(m, 'MM', '%m');
  m := REPLACE(m, 'DD', '%d');
  m := REPLACE(m, 'SS', '%s');
  m := REPLACE(REPLACE(m, 'AM', '%p'), 'PM', '%p');
  RETURN STR_TO_DATE(s, m);
END;
//
DELIMITER ;
