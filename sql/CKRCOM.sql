CREATE TABLE KF22 (
    業種コード INT,
    工事コード INT,
    工事名 VARCHAR(60),
    略名称 VARCHAR(20),
    契約区分 INT,
    登録月数 INT
);

CREATE TABLE KF23 (
    工事コード INT,
    工種コード INT,
    工種名 VARCHAR(60),
    略名称 VARCHAR(20),
    品名コード CHAR(10)
);
