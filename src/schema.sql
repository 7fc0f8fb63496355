-- The tables of 订单.mdb that the project uses, for SQLite in place of the Access file.
create table if not exists 用户 (_Identify integer primary key, 用户名 text, 密码 text);
create table if not exists 菜单 (_Identify integer primary key, 一级菜单 text, 二级菜单 text, 授权用户 text, 小图标 text, 大图标 text, 显示 bit);
create table if not exists 消息 (_Identify integer primary key, 标题 text, 内容 text, 日期 datetime, 用户 text, 接收用户 text);
create table if not exists 日志 (_Identify integer primary key, 用户 text, 日期 datetime, 项目 text, ip text);
create table if not exists 订单 (_Identify integer primary key, 产品ID text, 客户ID text, 日期 datetime, 数量 integer, 单价 double, 折扣 double);
create table if not exists 产品 (_Identify integer primary key, 产品ID text, 产品名称 text);
