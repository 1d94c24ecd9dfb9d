[items]
select item, qty, price from sample_items where category = '&1' order by item
