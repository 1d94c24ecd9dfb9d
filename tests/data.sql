drop table if exists t_item;
create table t_item (grp text, item text, qty integer, img bytea);
insert into t_item values ('A', 'apple', 3, @png), ('A', 'pear, green', 5, null), ('B', 'plum', 2, null);
create or replace function p_check(in p_code text, out r_status integer, out r_msg text)
  as $$ select case when p_code = 'ok' then 0 else 9 end, 'bad ' || p_code $$ language sql;
drop table if exists t_log;
create table t_log (v text);
