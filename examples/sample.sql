-- Sample data for the example host (examples/Example.vb) and the reports in examples/reports/.
-- Loaded into database safdemo, owned by role saf, by examples/setup-db.sh:
--   psql -v ON_ERROR_STOP=1 -v picdir=/abs/path/to/examples -d safdemo -f sample.sql
-- picdir is the absolute examples/ folder: orders.picture points at its logo.png.
-- Re-runnable: every table is dropped and created again. Names are lower case because
-- CryReport writes Table.ID unquoted and PostgreSQL folds it to lower case.

SET client_min_messages = warning;

DROP TABLE IF EXISTS items;
DROP TABLE IF EXISTS orders;
DROP TABLE IF EXISTS customers;
DROP TABLE IF EXISTS saffile;

CREATE TABLE customers (
    id   integer PRIMARY KEY,
    name text NOT NULL,
    city text NOT NULL
);

CREATE TABLE orders (
    id        integer PRIMARY KEY,
    customer  integer NOT NULL REFERENCES customers (id),
    amount    numeric(10, 2) NOT NULL,
    orderdate date NOT NULL,
    picture   text          -- path of a picture file (SAFPICTURE_picture in orders.rpt)
);

CREATE TABLE items (
    id      integer PRIMARY KEY,
    orderid integer NOT NULL REFERENCES orders (id),
    product text NOT NULL,
    qty     integer NOT NULL
);

-- A picture in filedata, its size in pixels in width and height (the blob picture of blob.rpt).
CREATE TABLE saffile (
    id          integer PRIMARY KEY,
    description text NOT NULL,
    filedata    bytea NOT NULL,
    width       integer NOT NULL,
    height      integer NOT NULL
);

INSERT INTO customers (id, name, city) VALUES
    (1, 'Acme Tools',      'Milan'),
    (2, 'Bianchi Srl',     'Turin'),
    (3, 'Colombo & Figli', 'Milan'),
    (4, 'Delta Trading',   'Rome'),
    (5, 'Esposito Foods',  'Naples');

INSERT INTO orders (id, customer, amount, orderdate, picture) VALUES
    ( 1, 1,  120.50, '2024-01-08', :'picdir' || '/logo.png'),
    ( 2, 2,   75.00, '2024-01-09', NULL),
    ( 3, 3,  980.00, '2024-01-12', :'picdir' || '/logo.png'),
    ( 4, 1,   45.20, '2024-01-15', NULL),
    ( 5, 4,  310.00, '2024-01-17', NULL),
    ( 6, 5,   12.90, '2024-01-19', NULL),
    ( 7, 2,  640.00, '2024-01-22', :'picdir' || '/logo.png'),
    ( 8, 3,  150.00, '2024-01-25', NULL),
    ( 9, 4,   88.80, '2024-01-29', NULL),
    (10, 1, 1500.00, '2024-02-01', :'picdir' || '/logo.png'),
    (11, 5,   99.99, '2024-02-03', NULL),
    (12, 2,  230.00, '2024-02-06', NULL),
    (13, 3,   60.00, '2024-02-09', NULL),
    (14, 4,  415.75, '2024-02-12', :'picdir' || '/logo.png'),
    (15, 1,  205.00, '2024-02-15', NULL),
    (16, 3,  330.30, '2024-02-19', NULL),
    (17, 2,   18.00, '2024-02-22', NULL),
    (18, 5,  720.00, '2024-02-26', :'picdir' || '/logo.png'),
    (19, 1,   55.00, '2024-03-01', NULL),
    (20, 4,  128.40, '2024-03-04', NULL),
    (21, 3,  470.00, '2024-03-07', NULL),
    (22, 2,  390.00, '2024-03-11', NULL),
    (23, 1,   82.00, '2024-03-14', NULL),
    (24, 5,   35.50, '2024-03-18', NULL);

INSERT INTO items (id, orderid, product, qty) VALUES
    (1,  1, 'Hammer',        2),
    (2,  1, 'Screwdriver',   5),
    (3,  3, 'Drill press',   1),
    (4,  7, 'Workbench',     1),
    (5, 10, 'Lathe',         1),
    (6, 10, 'Safety goggles', 10),
    (7, 14, 'Saw blades',    4),
    (8, 18, 'Pallet jack',   1);

-- Two pictures: 40x20 pixels (fits the report's box as it is) and 200x100 pixels (shrunk to it).
INSERT INTO saffile (id, description, filedata, width, height) VALUES
    (1, 'Small picture, 40x20 pixels',  decode('iVBORw0KGgoAAAANSUhEUgAAACgAAAAUCAIAAABwJOjsAAABAUlEQVRIx2PUqzViGAjANCC2DqTFLFhF5QQY/TSYPdSYZfiZnnz8t+PW3003/j768J+KFjOixTE7M0O1I6u/FhYHbbz2p3X/759/aeBjdmaGtdHssgLYw99fi8VIiil46U80uy82nSXSMv06YzgbxY5qR1ZctkKArABTtSMrVXyMsEZOgBFrCGP6W06AkZoW+2kwE6mHeJVEWeyhRqxxxKskymIZfmLzNP50QLLFTz7+I1LP4w/EqiTK4h23iM2hxKskyuJNN4g1jniVRFn86MP/jdf+ENSw8dofqpSdKMmkdf9v/PH3+MO/1v2/KbeVYQDLakasDYEBqJ3oBgasIQAAEWRfcySxxXgAAAAASUVORK5CYII=', 'base64'), 40, 20),
    (2, 'Large picture, 200x100 pixels', decode('iVBORw0KGgoAAAANSUhEUgAAAMgAAABkCAIAAABM5OhcAAAB8klEQVR42u3d0W3bQBQEQNFgMeohBbiAfLgM1+KPFJFCkrKk9GBowc1ipoIDFth7dySl4+/9foNXOx+34+o1MOh8HG9Xr4FBGosIjUXE+Tw0Fq93Pm4ai9c7HxqLAI1FhMYi4nw6FRLgHosI91hEmLGIcCokwvBOhOGdCMM7EYZ3Is6n4Z0AjUWE6wYiNBYRToVEnE/3WARoLCLMWEQ4FRKhsYhw807E4PD++ef31Uv4jq8fH1cv4ZVshS3GgjC8txgLwm83tBgLQmO1GAvCjNViLIjBU+F/aiwIH1O0GAvC518txoIwY7UYC8KpsMVYEBqrxVgQGqvFWBCG9xZjQdgKW4wFYStsMRaExmoxFoTGajEWhNdmWowF4SF0i7EgPIRuMRaExmoxFoQZq8VYEE6FLcaCcI/VYiwIjdViLAiN1WIsCG83tBgLwlbYYiwIW2GLsSA0VouxIDRWi7EgDO8txoLwELrFWBAeQrcYC8KM1WIsCD9u22IsCI3VYiwI91gtxoLQWC3GgnAqbDEWxPH+89fVa2CQrZAIwzsRGosIwzsR/hOaCI1FhBmLCKdCIjQWEV6bIUJjEeFUSISPKYjw+RcRrhuIMLwTYXgnwvBOhOGdCDMWEU6FRGgsIjQWEf7yhAj3WES4xyJCYxHhgpSIfwuIkQG6qne+AAAAAElFTkSuQmCC', 'base64'), 200, 100);
