-- Test_DataBase on PostgreSQL: the providers and the procedure that stores an uploaded file's XML.
CREATE TABLE PROVIDER (IfProv char(10), License char(20));

CREATE FUNCTION BULK_UPLOAD_XML_DATA(PROVDATA text) RETURNS integer AS $$
  WITH stored AS (
    INSERT INTO PROVIDER (IfProv, License)
    SELECT * FROM XMLTABLE('/Providers/Provider' PASSING (PROVDATA::xml)
                           COLUMNS IfProv text PATH 'IfProv', License text PATH 'License')
    RETURNING 1)
  SELECT count(*)::integer FROM stored
$$ LANGUAGE sql;
