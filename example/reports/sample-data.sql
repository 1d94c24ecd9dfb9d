drop table if exists sample_items;
create table sample_items (category text, item text, qty integer, price numeric(10,2));
insert into sample_items values
  ('fruit', 'apple', 3, 1.20), ('fruit', 'pear', 5, 0.80), ('fruit', 'plum, red', 2, 2.50),
  ('bread', 'rye', 1, 3.10);
