-- vvserver.sql: a stand-in for the vendor's VV server, which is not here.
-- The schema (tables, views, procedures and functions) that libUser and libGSpxx use on the VV
-- server, rebuilt on MariaDB (lower_case_table_names=1, utf8mb4). It holds no rows: tests and
-- tries insert their own. Nothing pre-loads users, coins or cards.
-- The licence server is not rebuilt: FN_ISSOFTREG refuses every code and FN_DESCREGNUM answers
-- every trial as over (fifteen zeros), so the registration checks stay in force.
-- Loaded with: mariadb vvserver < stubs/vvserver.sql

-- 用户 (VV号由服务器分配)
create or replace table VVUSERS (
  VV_ID bigint not null auto_increment primary key,
  CZ_ID varchar(40) not null unique,
  VV_NAME varchar(100) default '',
  VV_PWD varchar(200) collate utf8mb4_bin default '',
  VV_QRYPWD varchar(200) collate utf8mb4_bin default '',
  VV_MOBILE varchar(40) default '',
  VV_MAIL varchar(200) default '',
  VV_TEL varchar(40) default '',
  ADDR1 varchar(200) default '', ADDR2 varchar(200) default '', ADDR3 varchar(200) default '',
  ADDR4 varchar(200) default '', ADDR5 varchar(200) default '',
  CONT varchar(200) default '',
  ASK1 varchar(200) default '', ANS1 varchar(200) default '',
  ASK2 varchar(200) default '', ANS2 varchar(200) default '',
  ASK3 varchar(200) default '', ANS3 varchar(200) default '',
  STATE int default 0,
  GRADE int default 0,
  REMAIN int default 0,
  GOLDS int default 0,
  USERGROUP varchar(40) default '',
  WORKGROUP varchar(40) default '',
  LogIp varchar(60) default '',
  LogVer varchar(60) default '',
  LogTime varchar(40) default ''
) auto_increment = 10001;

-- 用户详细信息 (VV_PROTECT: 0 完全共享, -1 完全保密, 1 仅联系人可见)
create or replace table VVUSERINFO (
  VV_ID bigint not null primary key,
  VV_PROTECT int default 0
);

-- 商家信息
create or replace table VVCOINFO (
  VV_ID bigint not null primary key,
  CO_NAME varchar(200),
  CO_ADDR varchar(200) default '',
  CO_WEB varchar(200) default '',
  CO_BANK varchar(200) default '',
  CO_BANKACCOUNT varchar(100) default '',
  CO_BUSI varchar(200) default '',
  CO_DUTY varchar(100) default '',
  IS_STORE int default 0,
  IS_PRODUCER int default 0,
  IS_SUPPLIER int default 0
);

-- DMail: DATATYPE is the payload DataSet's type name, CONTENT its XML with schema
create or replace table DMAIL (
  CZID varchar(40) not null primary key,
  FROMVV bigint not null,
  TOVV bigint not null,
  DTYPE int not null,
  MEMO varchar(500) default '',
  DATATYPE varchar(400) not null,
  CONTENT longtext,
  CRDATE datetime default current_timestamp,
  key (TOVV)
);

-- 疑问 (父节点ID 1601) 和消息 (父节点ID 1611, 操作员 = ',发送VV,接收VV,')
create or replace table 文档信息 (
  操作ID varchar(40) not null primary key,
  父节点ID varchar(40) default '',
  节点类型 int default 0,
  共享等级 int default 0,
  删除 tinyint(1) default 0,
  标题 text,
  内容 text,
  所有人 varchar(40) default '',
  操作员 varchar(200) default '',
  操作时间 datetime,
  修改人员 varchar(40) default '',
  修改时间 varchar(40) default '',
  处理状态 int default 0
);

-- 短信发件箱
create or replace table SMSOUTBOX (
  ID bigint not null auto_increment primary key,
  VV_ID bigint not null,
  MOBILE varchar(40) not null,
  CONTENT varchar(1000) default '',
  CRDATE datetime default current_timestamp,
  STATE int default 0
);

-- 消费流水 (GOLDS: 扣除的VV币)
create or replace table VVSPENDS (
  ID bigint not null auto_increment primary key,
  VV_ID bigint not null,
  SPTYPE varchar(40) default '',
  SPMEMO varchar(200) default '',
  SPCOUNT int default 0,
  GOLDS int default 0,
  CrDate datetime default current_timestamp
);

create or replace view VW_VVSPENDS as
  select s.ID, s.VV_ID, u.VV_NAME, s.SPTYPE, s.SPMEMO, s.SPCOUNT, s.GOLDS, s.CrDate
  from VVSPENDS s left join VVUSERS u on u.VV_ID = s.VV_ID;

-- 充值卡 (STATE 0 未用, 1 已用)
create or replace table CARDINFO (
  CARDNO varchar(40) not null primary key,
  CARDPWD varchar(200) collate utf8mb4_bin not null,
  CardValue int not null default 0,
  STATE int not null default 0,
  USEVVID bigint,
  USEDATE datetime
);

-- 软件注册记录
create or replace table SOFTREG (
  ID bigint not null auto_increment primary key,
  REGCODE varchar(200) default '',
  SNCODE text,
  REGDATE datetime,
  USERVVID bigint,
  PAYMEMO varchar(200) default '',
  PAYTYPE varchar(20) default '',
  PAYDATE datetime,
  VERTYPE varchar(40) default '',
  STARTDATE datetime,
  PAYMONEY decimal(18,2) default 0,
  REGMONTH decimal(18,2) default 0,
  REGYEAR int default 0,
  ENDDATE datetime
);

-- 全局定义 (GetRemoteGlobalDefine: MAILSRV, ADSPERIOD, MAILTO, WRICHCABVER2, WRICHCAB2, SENDERROR …)
create or replace table GLOBALDEFINE (
  NAME varchar(100) not null primary key,
  VALUE text
);

-- 数据库连接定义 (GetDbConnectDefine: WSSMDB, 加密的连接字符串)
create or replace table DBCONNECTDEFINE (
  NAME varchar(100) not null primary key,
  VALUE text
);

-- 广告地址 (ADTYPE: 'HOR' 横向, 'VER' 纵向; 按 SORTNO 排列)
create or replace table ADSDEFINE (
  ID bigint not null auto_increment primary key,
  ADTYPE varchar(10) not null,
  URL varchar(500) not null,
  SORTNO int default 0
);

-- 网上商品库 (the columns of the local 商品信息), read through VW_SPXX
create or replace table SPXX (
  操作ID varchar(40) not null primary key,
  所属类别 varchar(100),
  商品条码 varchar(60),
  商品名称 varchar(200),
  商品简码 varchar(100),
  规格型号 varchar(100),
  商品单位 varchar(40),
  预设售价 decimal(18,2),
  预设进价 decimal(18,2),
  商品颜色 varchar(40),
  生产厂商 varchar(200),
  是否不积分 tinyint(1),
  库存下限 int,
  操作时间 datetime,
  操作员 varchar(40),
  是否使用 tinyint(1),
  CO_ID varchar(40),
  VV_ID bigint,
  key (商品条码),
  key (所属类别)
);

create or replace view VW_SPXX as
  select 操作ID, 所属类别, 商品条码, 商品名称, 商品简码, 规格型号, 商品单位, 预设售价, 预设进价,
         商品颜色, 生产厂商, 是否不积分, 库存下限, 操作时间, 操作员, 是否使用, CO_ID, VV_ID
  from SPXX;

-- 移动盘点 (CZY: 操作员VV号)
create or replace table PDXX (
  ID bigint not null auto_increment primary key,
  CZY varchar(40) not null,
  SPTM varchar(60) not null,
  PDSL int default 0,
  PDDATE datetime,
  CO_ID varchar(40) default '',
  key (CZY)
);

-- 队列中的 execute SP_ADD_GRADE_N id,1: 提升用户等级
create or replace procedure SP_ADD_GRADE_N(in p_id bigint, in p_n int)
  update VVUSERS set GRADE = GRADE + p_n where VV_ID = p_id;

-- 注册码检查: 许可证服务器没有重建, 任何注册码都无效
create or replace function FN_ISSOFTREG(p_app varchar(100), p_ver varchar(100), p_zcm text) returns int
  deterministic return 0;

-- 试用期检查: 任何试用值都已到期 (以十五个0开头)
create or replace function FN_DESCREGNUM(p_value text) returns varchar(40)
  deterministic return '000000000000000';
