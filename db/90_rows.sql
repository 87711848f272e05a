-- The rows H0103MT needs to start: the system master row of the company in src/INI/共通初期設定.xml
-- (rounding 0 = 四捨五入, quit time 23:59, journal folder created by start.sh, multi-tax).
INSERT INTO SYSTM (KAISYA, HASU, S_TIME, JANALDIR, MULTI_TAX) VALUES (1, 0, 2359, '/var/lib/h0103mt/JANAL', 2);
