-- Stand-in for the production system's libraries (its AS400 files and programs, an outside server not among the 20 parts).
-- The production libraries that 006's weekly programming (page 9) reaches through the company's second connection (an_aziende.DB2),
-- naming them before the table: lannetia_fil.pdpro00f, the programme file the board's save writes and its synchronisation reads back
-- into pdpro00f (PDATT 'A': the programme is closed); lannetia_objv3.PDPRO00C, the pre-cleaning program the save calls for the department.
CREATE DATABASE IF NOT EXISTS lannetia_fil CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS lannetia_fil.pdpro00f (PDPRG INT NOT NULL, PDSQF INT NOT NULL DEFAULT 0, PDFAM VARCHAR(50) DEFAULT '', PDPAR VARCHAR(50) DEFAULT '', PDDEP VARCHAR(255) DEFAULT '', PDNOC INT DEFAULT 0, PDROC INT DEFAULT 0, PDDOC INT DEFAULT 0, PDCOC INT DEFAULT 0,
  PDORP VARCHAR(50) DEFAULT '', PDLOT VARCHAR(50) DEFAULT '', PDCOM VARCHAR(50) DEFAULT '', PDCLI VARCHAR(50) DEFAULT '', PDRAS VARCHAR(255) DEFAULT '', PDDOP INT DEFAULT 0, PDLNP VARCHAR(50) DEFAULT '', PDSEQ INT DEFAULT 0, PDDTP INT DEFAULT 0,
  PDDEF VARCHAR(10) DEFAULT '', PDORD DECIMAL(18,6) DEFAULT 0, PDENT DECIMAL(18,6) DEFAULT 0, PDDSP INT DEFAULT 0, PDSCO INT DEFAULT 0, PDIMD VARCHAR(100) DEFAULT '', PDIMN INT DEFAULT 0, PDIMC INT DEFAULT 0,
  PDNT1 VARCHAR(255) DEFAULT '', PDNT2 VARCHAR(255) DEFAULT '', PDNT3 VARCHAR(255) DEFAULT '', PDNT4 VARCHAR(255) DEFAULT '', PDNT5 VARCHAR(255) DEFAULT '', PDVDB VARCHAR(50) DEFAULT '', PDRAFF VARCHAR(10) DEFAULT '',
  PDALG VARCHAR(255) DEFAULT '', PDINC VARCHAR(255) DEFAULT '', PDIMI VARCHAR(255) DEFAULT '', PDIME VARCHAR(255) DEFAULT '', PDVAL VARCHAR(10) DEFAULT '', PDERR INT DEFAULT 0, PDERD VARCHAR(255) DEFAULT '',
  PDDATM INT DEFAULT 0, PDTIMM INT DEFAULT 0, PDFLGM VARCHAR(10) DEFAULT '', PDTOL1 TEXT DEFAULT '', PDTOL2 TEXT DEFAULT '', PDQTL INT DEFAULT 0, PDINTM VARCHAR(10) DEFAULT '', PDATT VARCHAR(1) DEFAULT '',
  PRIMARY KEY (PDPRG, PDSQF));
CREATE DATABASE IF NOT EXISTS lannetia_objv3;
-- the pre-cleaning program belongs to the production system, not to the 20 parts, and nothing here tells what it writes: it does nothing
CREATE OR REPLACE PROCEDURE lannetia_objv3.PDPRO00C(IN REPARTO VARCHAR(50)) BEGIN END;
GRANT ALL PRIVILEGES ON lannetia_fil.* TO 'pwnet'@'127.0.0.1';
GRANT ALL PRIVILEGES ON lannetia_fil.* TO 'pwnet'@'localhost';
GRANT ALL PRIVILEGES ON lannetia_objv3.* TO 'pwnet'@'127.0.0.1';
GRANT ALL PRIVILEGES ON lannetia_objv3.* TO 'pwnet'@'localhost';
