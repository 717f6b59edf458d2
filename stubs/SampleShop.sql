-- Stand-in for a live store's rows: the sample shop, store 1, with its print settings and bill SD1
-- of 2 April 2012 (the bill that Default.aspx.vb prints).
INSERT INTO Store VALUES (1, 'Valtalin Anna Nagar', 'TN/CHN/20B/1234', '33761234567', '044-26161234');

INSERT INTO Option4Store VALUES
    (1, 'BillHeaderMessage1', 'No. 12, 2nd Avenue, Anna Nagar, Chennai'),
    (1, 'BillFooterMessage2', 'Thank you. Get well soon.'),
    (1, 'SignatureText', 'For Valtalin Pharmacy'),
    (1, 'SignatureAlignment', '2'),
    (1, 'ForwardFeedLen', '3');

INSERT INTO SaleInfo VALUES (1, '2012-04-02', 'SD', 1, 1, '10:35 AM', 'C0042', 'Lakshmi Raman',
    'Dr. S. Kumar', 54, 'Female', 12.35, 247.00, 12.35, 234.65);

INSERT INTO SaleDetail VALUES
    (1, '2012-04-02', 'SD', 1, 1, 1001, 'Paracetamol 500mg Tablet', 'CIP', 'H', 'PC2231', '2014-08-15', 15.00, 15.00, 10, 150.00),
    (1, '2012-04-02', 'SD', 1, 2, 1002, 'Cotton Roll 50g', 'JNJ', '', 'CR17', NULL, 48.50, 48.50, 2, 97.00);

INSERT INTO Product4Store VALUES (1, 1002, 'R3');
