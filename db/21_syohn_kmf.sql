-- 商品マスター・顧客マスター・顧客SUB・受注売上共通TR（src/clsSYOHN.vb, clsKMF.vb, clsKMFSUB.vb, clsJUTZ.vb）。
-- SYOHN と KMF の列の順は変えないこと: fnc商品_変更・fnc顧客_変更 は mbln有効(i) の i を列番号
-- (0 始まり) として更新する (SYOHN 33 = UKIN, 34 = UKINS; KMF 59 = URIZAN)。

-- 商品マスター（商品単独登録 SNAME 999/40 = 1 のときは店舗 0 に会社共通）
CREATE TABLE SYOHN (
    KAISYA      INTEGER NOT NULL,       --  0
    TENPO       INTEGER NOT NULL,       --  1
    CD          BIGINT NOT NULL,        --  2 JAN
    SCD         BIGINT DEFAULT 0,       --  3
    NM          VARCHAR(60),            --  4
    KANA        VARCHAR(60),            --  5
    BUMON       INTEGER DEFAULT 0,      --  6
    CLASS       INTEGER DEFAULT 0,      --  7
    MAKER       INTEGER DEFAULT 0,      --  8
    SIIRE       INTEGER DEFAULT 0,      --  9
    KISETU      INTEGER DEFAULT 0,      -- 10
    HINBAN      VARCHAR(30),            -- 11
    HINBAN_N    INTEGER DEFAULT 0,      -- 12
    COLOR       VARCHAR(20),            -- 13
    COLOR_N     INTEGER DEFAULT 0,      -- 14
    SSIZE       VARCHAR(20),            -- 15
    COLONO      INTEGER DEFAULT 0,      -- 16
    SIZENO      INTEGER DEFAULT 0,      -- 17
    KIKAKCD1    INTEGER DEFAULT 0,      -- 18
    KIKAKCD2    INTEGER DEFAULT 0,      -- 19
    KIKAKCD3    INTEGER DEFAULT 0,      -- 20
    KIKAKCD4    INTEGER DEFAULT 0,      -- 21
    KIKAKCD5    INTEGER DEFAULT 0,      -- 22
    KIKAKCD6    INTEGER DEFAULT 0,      -- 23
    HINKUBN1    INTEGER DEFAULT 0,      -- 24
    HINKUBN2    INTEGER DEFAULT 0,      -- 25
    URITAX      INTEGER DEFAULT 0,      -- 26
    SIRTAX      INTEGER DEFAULT 0,      -- 27
    TAXNO       INTEGER DEFAULT 0,      -- 28
    TAXNO2      INTEGER DEFAULT 0,      -- 29
    TAXNO_D     INTEGER DEFAULT 0,      -- 30
    DKIN        NUMERIC DEFAULT 0,      -- 31 原単価 税抜
    DKINS       NUMERIC DEFAULT 0,      -- 32 原単価 税込
    UKIN        NUMERIC DEFAULT 0,      -- 33 売単価 税抜
    UKINS       NUMERIC DEFAULT 0,      -- 34 売単価 税込
    UKIN_K2     NUMERIC DEFAULT 0,      -- 35
    UKINS_K2    NUMERIC DEFAULT 0,      -- 36
    TEIKA       NUMERIC DEFAULT 0,      -- 37
    TUKIN       NUMERIC DEFAULT 0,      -- 38
    GENKA       INTEGER DEFAULT 0,      -- 39
    KUKIN1      NUMERIC DEFAULT 0,      -- 40
    KUKIN2      NUMERIC DEFAULT 0,      -- 41
    KUKIN3      NUMERIC DEFAULT 0,      -- 42
    ITAK        INTEGER DEFAULT 0,      -- 43
    NKUBN1      INTEGER DEFAULT 0,      -- 44
    NKUBN2      INTEGER DEFAULT 0,      -- 45
    NBRITU      NUMERIC DEFAULT 0,      -- 46
    MENKUBN     INTEGER DEFAULT 0,      -- 47
    MIX         INTEGER DEFAULT 0,      -- 48
    PBAISU      INTEGER DEFAULT 0,      -- 49
    SETKUB      INTEGER DEFAULT 0,      -- 50
    MKUBN       INTEGER DEFAULT 0,      -- 51
    PRES        INTEGER DEFAULT 0,      -- 52
    FPOINT      INTEGER DEFAULT 0,      -- 53
    TANI        INTEGER DEFAULT 0,      -- 54
    IRISUU      NUMERIC DEFAULT 0,      -- 55
    SSDATE      INTEGER DEFAULT 0,      -- 56
    TANTO       BIGINT DEFAULT 0,       -- 57
    KINKYU      INTEGER DEFAULT 0,      -- 58
    OPEN1       VARCHAR(40),            -- 59
    SETDATE     INTEGER DEFAULT 0,      -- 60
    HENDATE     INTEGER DEFAULT 0,      -- 61
    DELDATE     INTEGER DEFAULT 0,      -- 62
    KOSDATE     INTEGER DEFAULT 0,      -- 63
    KOSTIME     INTEGER DEFAULT 0,      -- 64
    TNMTNO      INTEGER DEFAULT 0,      -- 65
    PGMID       VARCHAR(20),            -- 66
    PRIMARY KEY (KAISYA, TENPO, CD)
);

-- 顧客マスター（会社単位。CD = 顧客番号、CCD = 顧客コード）
CREATE TABLE KMF (
    KAISYA      INTEGER NOT NULL,       --  0
    CD          BIGINT NOT NULL,        --  1
    CCD         BIGINT DEFAULT 0,       --  2
    NM          VARCHAR(60),            --  3
    KANA        VARCHAR(60),            --  4
    TENPO       INTEGER DEFAULT 0,      --  5
    CHIKU       INTEGER DEFAULT 0,      --  6
    TANTO       BIGINT DEFAULT 0,       --  7
    NYUKAI      INTEGER DEFAULT 0,      --  8
    MARR        INTEGER DEFAULT 0,      --  9
    SEX         INTEGER DEFAULT 0,      -- 10
    BIRTH       INTEGER DEFAULT 0,      -- 11
    TEL         VARCHAR(20),            -- 12
    KEITAI      VARCHAR(20),            -- 13
    FAX         VARCHAR(20),            -- 14
    ZIPCD       VARCHAR(10),            -- 15
    ADDR1       VARCHAR(80),            -- 16
    ADDR2       VARCHAR(80),            -- 17
    ADDR3       VARCHAR(80),            -- 18
    MAIL        VARCHAR(80),            -- 19
    MEMO        VARCHAR(200),           -- 20
    RANK        INTEGER DEFAULT 0,      -- 21
    PRANK       INTEGER DEFAULT 0,      -- 22
    MEIFLG      INTEGER DEFAULT 0,      -- 23
    DMFLG       INTEGER DEFAULT 0,      -- 24
    SKUBN1      INTEGER DEFAULT 0,      -- 25
    SKUBN2      INTEGER DEFAULT 0,      -- 26
    SKUBN3      INTEGER DEFAULT 0,      -- 27
    SKUBN4      INTEGER DEFAULT 0,      -- 28
    SKUBN5      INTEGER DEFAULT 0,      -- 29
    POINT       INTEGER DEFAULT 0,      -- 30
    RPOINT      INTEGER DEFAULT 0,      -- 31
    UDATE       INTEGER DEFAULT 0,      -- 32
    YUKODATE    INTEGER DEFAULT 0,      -- 33
    TYMD        INTEGER DEFAULT 0,      -- 34
    TAXKUBN     INTEGER DEFAULT 0,      -- 35
    KAKERITU    NUMERIC DEFAULT 0,      -- 36
    NEBIKIRITU  NUMERIC DEFAULT 0,      -- 37
    SIMEBI      INTEGER DEFAULT 0,      -- 38
    KAISYUTUKI  INTEGER DEFAULT 0,      -- 39
    KAISYUBI    INTEGER DEFAULT 0,      -- 40
    KAISYUKUBN  INTEGER DEFAULT 0,      -- 41
    SEIKYUKUBN  INTEGER DEFAULT 0,      -- 42
    SEIKYUSAKI  BIGINT DEFAULT 0,       -- 43
    GENDOGAKU   NUMERIC DEFAULT 0,      -- 44
    KINMUSAKI   VARCHAR(60),            -- 45
    KINMUTEL    VARCHAR(20),            -- 46
    RAITEN      INTEGER DEFAULT 0,      -- 47
    URIKEI      NUMERIC DEFAULT 0,      -- 48
    URIDATE     INTEGER DEFAULT 0,      -- 49
    NYUDATE     INTEGER DEFAULT 0,      -- 50
    ZANDATE     INTEGER DEFAULT 0,      -- 51
    ZENZAN      NUMERIC DEFAULT 0,      -- 52
    URIKIN      NUMERIC DEFAULT 0,      -- 53
    ZEIKIN      NUMERIC DEFAULT 0,      -- 54
    HENPIN      NUMERIC DEFAULT 0,      -- 55
    NEBIKI      NUMERIC DEFAULT 0,      -- 56
    NYUKIN      NUMERIC DEFAULT 0,      -- 57
    TYOSEI      NUMERIC DEFAULT 0,      -- 58
    URIZAN      NUMERIC DEFAULT 0,      -- 59 売掛残
    SETDATE     INTEGER DEFAULT 0,      -- 60
    HENDATE     INTEGER DEFAULT 0,      -- 61
    DELDATE     INTEGER DEFAULT 0,      -- 62
    KOSDATE     INTEGER DEFAULT 0,      -- 63
    KOSTIME     INTEGER DEFAULT 0,      -- 64
    TNMTNO      INTEGER DEFAULT 0,      -- 65
    PGMID       VARCHAR(20),            -- 66
    PRIMARY KEY (KAISYA, CD)
);
CREATE INDEX KMF_CCD ON KMF (KAISYA, CCD);

-- 顧客SUBマスター（VALUE1 = 売上個数の累計）
CREATE TABLE KMFSUB (
    KAISYA      INTEGER NOT NULL,
    CD          BIGINT NOT NULL,        -- 顧客番号 (KMF.CD)
    VALUE1      NUMERIC DEFAULT 0,
    SETDATE     INTEGER DEFAULT 0,
    HENDATE     INTEGER DEFAULT 0,
    DELDATE     INTEGER DEFAULT 0,
    KOSDATE     INTEGER DEFAULT 0,
    KOSTIME     INTEGER DEFAULT 0,
    TNMTNO      INTEGER DEFAULT 0,
    PGMID       VARCHAR(20),
    PRIMARY KEY (KAISYA, CD)
);

-- 受注売上共通TR（売上取込は区分 11 売上・12 金銭過不足、SEQ = DENP）
CREATE TABLE JUTZT (
    KAISYA      INTEGER NOT NULL,
    S_DATE      INTEGER NOT NULL,
    TENPO       INTEGER NOT NULL,
    REGNO       INTEGER NOT NULL,
    SEQ         INTEGER NOT NULL,
    KUBN        INTEGER NOT NULL,
    MKUBN       INTEGER DEFAULT 0,      -- 1 商品 4 値引 5 運賃
    KYAKU       BIGINT DEFAULT 0,
    CCD         BIGINT DEFAULT 0,
    DDATE       INTEGER DEFAULT 0,
    DENP        BIGINT DEFAULT 0,
    GYO         INTEGER NOT NULL,
    BGYO        INTEGER NOT NULL,
    SNM         VARCHAR(100),
    ZEI         NUMERIC DEFAULT 0,
    KEI         NUMERIC DEFAULT 0,
    DIKUBN      INTEGER DEFAULT 0,
    HSKUBN      INTEGER DEFAULT 0,
    KTANTO      VARCHAR(20),
    MEMO1       VARCHAR(100),
    MEMO2       VARCHAR(100),
    MEMO3       VARCHAR(100),
    MEMO4       VARCHAR(100),
    NH_KYAKU    BIGINT DEFAULT 0,
    NH_NM       VARCHAR(60),
    NH_TEL      VARCHAR(20),
    NH_ZIPCD    VARCHAR(10),
    NH_ADDR1    VARCHAR(80),
    NH_ADDR2    VARCHAR(80),
    NH_ADDR3    VARCHAR(80),
    IR_KYAKU    BIGINT DEFAULT 0,
    IR_NM       VARCHAR(60),
    IR_TEL      VARCHAR(20),
    IR_ZIPCD    VARCHAR(10),
    IR_ADDR1    VARCHAR(80),
    IR_ADDR2    VARCHAR(80),
    IR_ADDR3    VARCHAR(80),
    SETDATE     INTEGER DEFAULT 0,
    HENDATE     INTEGER DEFAULT 0,
    DELDATE     INTEGER DEFAULT 0,
    KOSDATE     INTEGER DEFAULT 0,
    KOSTIME     INTEGER DEFAULT 0,
    TNMTNO      INTEGER DEFAULT 0,
    PGMID       VARCHAR(20),
    PRIMARY KEY (KAISYA, S_DATE, TENPO, REGNO, KUBN, SEQ, GYO, BGYO)
);
