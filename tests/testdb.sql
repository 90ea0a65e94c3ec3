-- Test setup beside the schema, run as the server's superuser: the user MIVETIX, who gets postcode
-- and address in the summary, reads the same tables.
create role mivetix login password 'bravitro';
alter role mivetix set search_path = bravitro;
grant usage on schema bravitro to mivetix;
grant select on all tables in schema bravitro to mivetix;
