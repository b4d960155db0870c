-- Source rows of the Documents job: the legacy table inst. recdate and A17 count days from
-- 12/28/1800, rectime is hundredths of a second; A7 + A8 is the fee paid; insttype goes through
-- [Instrument Mapping.csv]. 2001-00103 maps to code 104, which is not among the Instruments.
CREATE TABLE inst (
    ID int, InstNo nvarchar(20), recdate int, rectime int, A17 int,
    B1 nvarchar(50), B2 nvarchar(50), B3 nvarchar(50), B4 nvarchar(50), C6 nvarchar(2), C7 nvarchar(10),
    ImageCount int, A7 decimal(10,2), A8 decimal(10,2), B9 decimal(12,2), insttype nvarchar(10),
    A4 nvarchar(10), A5 nvarchar(10), E2 nvarchar(100), D1 nvarchar(100)
)
INSERT INTO inst VALUES (1, '2001-00101', 73151, 3600000, 73144, 'First Title Co', '100 Main St', NULL, 'Austin', 'TX', '78701',
    2, 12.50, 3.00, 150000, 'WD', '12', '345', 'Corrected copy', 'Lot 4 Block 2 Oak Hills')
INSERT INTO inst VALUES (2, '2001-00102', 73152, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
    1, NULL, 0, NULL, 'MTG', '12', '346', NULL, NULL)
INSERT INTO inst VALUES (3, '2001-00103', 73152, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
    1, 5.00, NULL, NULL, 'XX', '12', '347', NULL, NULL)
GO
