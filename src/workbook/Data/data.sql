-- SQLite schema and seed of the elvivo database (stands in for the Access file Data\data.mdb)
CREATE TABLE 操作员 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 操作员 TEXT, 密码 TEXT, 描述说明 TEXT);
CREATE TABLE 权限设置 (操作员 TEXT, 页面名称 TEXT, 查看 TEXT, 添加 TEXT, 修改 TEXT, 删除 TEXT, 审核 TEXT, 反审 TEXT, 作废 TEXT, 导出 TEXT, 打印 TEXT);
CREATE TABLE 权限模块 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 模块名称 TEXT, 页面名称 TEXT, 查看 TEXT, 添加 TEXT, 修改 TEXT, 删除 TEXT, 审核 TEXT, 反审 TEXT, 作废 TEXT, 导出 TEXT, 打印 TEXT, 排序码 INTEGER);
CREATE TABLE 系统日志 (操作员 TEXT, 日志内容 TEXT, 操作时间 TEXT);
CREATE TABLE 单据前缀 (单据名称 TEXT, 前缀 TEXT);
CREATE TABLE 流水号 (日期 TEXT, 类型 TEXT, 流水号 INTEGER);
CREATE TABLE 供货单位 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 供货单位 TEXT, 联系人 TEXT, 联系电话 TEXT, 单位地址 TEXT, 备注 TEXT);
CREATE TABLE 出货单位 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 出货单位 TEXT, 联系人 TEXT, 联系电话 TEXT, 单位地址 TEXT, 备注 TEXT);
CREATE TABLE 货物信息 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 货物编号 TEXT, 货物名称 TEXT, 规格型号 TEXT, 单位 TEXT, 条码 TEXT, 入库价 REAL, 出库价 REAL, 货物分类 TEXT, 最低库存 REAL, 最高库存 REAL, 备注信息 TEXT);
CREATE TABLE 职员信息 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 工号 TEXT, 姓名 TEXT, 性别 TEXT, 联系电话 TEXT, 职务 TEXT, 部门 TEXT);
CREATE TABLE 仓库信息 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 仓库名称 TEXT, 联系人 TEXT, 联系电话 TEXT, 仓库地址 TEXT, 备注 TEXT);
CREATE TABLE 入库类别 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 类别名称 TEXT);
CREATE TABLE 出库类别 (ID INTEGER PRIMARY KEY AUTOINCREMENT, 类别名称 TEXT);
CREATE TABLE 入库明细 (单据编号 TEXT, 单据日期 TEXT, 往来单位 TEXT, 供货人 TEXT, 单位地址 TEXT, 联系电话 TEXT, 单据批注 TEXT, 订单号 TEXT, 入库类别 TEXT, 入库仓库 TEXT, 经手人 TEXT, 单据状态 TEXT, 制单人 TEXT, 制单时间 TEXT, 审核人 TEXT, 审核时间 TEXT, 货物编号 TEXT, 货物名称 TEXT, 规格型号 TEXT, 单位 TEXT, 单价 REAL, 数量 REAL, 金额 REAL, 货物分类 TEXT, 条码 TEXT, 备注 TEXT);
CREATE TABLE 出库明细 (单据编号 TEXT, 单据日期 TEXT, 往来单位 TEXT, 供货人 TEXT, 单位地址 TEXT, 联系电话 TEXT, 单据批注 TEXT, 订单号 TEXT, 出库类别 TEXT, 出库仓库 TEXT, 经手人 TEXT, 单据状态 TEXT, 制单人 TEXT, 制单时间 TEXT, 审核人 TEXT, 审核时间 TEXT, 货物编号 TEXT, 货物名称 TEXT, 规格型号 TEXT, 单位 TEXT, 单价 REAL, 数量 REAL, 金额 REAL, 货物分类 TEXT, 条码 TEXT, 备注 TEXT);
INSERT INTO 操作员 (操作员, 密码, 描述说明) VALUES ('admin', 'UZx6JpEd/wXqYF9C+luwug==', '系统管理员');
INSERT INTO 单据前缀 VALUES ('入库单据', 'RK'), ('出库单据', 'CK');
INSERT INTO 权限模块 (模块名称, 页面名称, 排序码, 查看, 添加, 修改, 删除, 审核, 反审, 作废, 导出, 打印) VALUES
('基础资料', '供货单位', 1, '√', '√', '√', '√', '', '', '', '√', ''),
('基础资料', '出货单位', 2, '√', '√', '√', '√', '', '', '', '√', ''),
('基础资料', '货物信息', 3, '√', '√', '√', '√', '', '', '', '√', ''),
('基础资料', '职员信息', 4, '√', '√', '√', '√', '', '', '', '√', ''),
('基础资料', '仓库信息', 5, '√', '√', '√', '√', '', '', '', '√', ''),
('基础资料', '入库类别', 6, '√', '√', '√', '√', '', '', '', '√', ''),
('基础资料', '出库类别', 7, '√', '√', '√', '√', '', '', '', '√', ''),
('入库管理', '入库单', 1, '√', '√', '√', '√', '√', '√', '√', '√', '√'),
('入库管理', '入库单查询', 2, '√', '', '', '', '', '', '', '', ''),
('出库管理', '出库单', 1, '√', '√', '√', '√', '√', '√', '√', '√', '√'),
('出库管理', '出库单查询', 2, '√', '', '', '', '', '', '', '', ''),
('库存报表', '库存查询', 1, '√', '', '', '', '', '', '', '', ''),
('库存报表', '进销存报表', 2, '√', '', '', '', '', '', '', '', ''),
('库存报表', '库存汇总', 3, '√', '', '', '', '', '', '', '', ''),
('系统管理', '操作员', 1, '√', '√', '√', '√', '', '', '', '√', ''),
('系统管理', '权限设置', 2, '√', '', '√', '', '', '', '', '', ''),
('系统管理', '系统设置', 3, '√', '', '', '', '', '', '', '', ''),
('系统管理', '系统初始化', 4, '√', '', '', '', '', '', '', '', ''),
('系统管理', '数据备份', 5, '√', '', '', '', '', '', '', '', ''),
('系统管理', '数据还原', 6, '√', '', '', '', '', '', '', '', '');
