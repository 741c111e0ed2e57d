-- Stand-in for two Oracle functions that the page's SQL uses and MariaDB lacks, loaded into
-- MariaDB running with sql_mode=ORACLE. TO_DATE reads the masks the page uses
-- ('dd/MM/yyyy' and 'dd/MM/yyyy hh24:mi:ss'); TRUNC drops the time of a date.
DELIMITER //
CREATE OR REPLACE FUNCTION TO_DATE(p_text VARCHAR2, p_mask VARCHAR2) RETURN DATE AS
BEGIN
  RETURN STR_TO_DATE(p_text, REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(p_mask,
    'hh24', '%H'), 'mi', '%i'), 'ss', '%s'), 'dd', '%d'), 'MM', '%m'), 'yyyy', '%Y'));
END;
//
CREATE OR REPLACE FUNCTION TRUNC(p_date DATE) RETURN DATE AS
BEGIN
  RETURN CAST(p_date AS DATE);
END;
//
DELIMITER ;
