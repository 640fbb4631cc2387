-- Sample data for the POS database stand-in: two shops (2 and 3) over 2026-12-01 and 2026-12-02,
-- every receipt at 7 % VAT with VAT-inclusive prices.

INSERT INTO ProductLevel(ProductLevelID, ProductLevelCode, ProductLevelName, ProductLevelOrder, Deleted, IsShop) VALUES
 (1, 'HQ', 'Head Office', 0, 0, 0), (2, 'S01', 'Central Shop', 1, 0, 1), (3, 'S02', 'Riverside Shop', 2, 0, 1);
INSERT INTO ProductGroup VALUES (1, 'G01', 'Beverage'), (2, 'G02', 'Food');
INSERT INTO ProductDept VALUES (1, 1, 'D01', 'Drinks'), (2, 2, 'D02', 'Bakery');
INSERT INTO DummyGroupOrdering VALUES (1, 'G01'), (2, 'G02');
INSERT INTO DummyDeptOrdering VALUES (1, 'D01'), (2, 'D02');
INSERT INTO Products(ProductID, ProductDeptID, ProductCode, ProductBarCode, ProductName, ProductName1, ProductDesp, TakeAway) VALUES
 (1, 1, 'C01', '8850001', 'Coffee', 'Kafae', 'Hot coffee', 0), (2, 1, 'T01', '8850002', 'Tea', 'Cha', 'Hot tea', 0),
 (3, 2, 'K01', '8850003', 'Cake', 'Khanom', 'Butter cake', 0), (4, 2, 'L01', '8850004', 'Lunch Set', 'Set Lunch', 'Flexible lunch set', 0),
 (5, 2, 'W01', '8850005', 'Sandwich', 'Sandwich', 'Lunch set choice', 0);
INSERT INTO SaleMode VALUES (1, 'Dine In', 0, ''), (2, 'Take Away', 0, 'TA-'), (3, 'Delivery', 1, '(D)');
INSERT INTO PayType(TypeID, PayType, DisplayName, IsSale, IsVAT, IsOtherReceipt, IsPrepaid, PayTypeOrdering, ConvertPayTypeTo) VALUES
 (1, 'Cash', 'CASH', 1, 1, 0, 0, 1, 0), (2, 'Credit Card', 'CARD', 1, 1, 0, 0, 2, 0),
 (3, 'Voucher', 'VOUCHER', 1, 0, 0, 0, 3, 0), (20, 'Visa', 'VISA', 1, 1, 0, 0, 4, 2);
INSERT INTO PromotionPriceGroup VALUES (10, 'Happy Hour');
INSERT INTO TableZone VALUES (1, 'Main Hall');
INSERT INTO TableNo VALUES (1, 'A1', 1);
INSERT INTO ComputerName VALUES (1, 'POS1', 'REG-001'), (2, 'POS2', 'REG-002');
INSERT INTO Staffs VALUES (1, 'Ann', 'Lee'), (2, 'Bob', 'Ray');
INSERT INTO CompanyProfile VALUES (2, 7), (3, 7);
INSERT INTO Property VALUES (1, 'CompanyName', 'Sample Cafe');

INSERT INTO Session VALUES
 (1, 1, 2, '2026-12-01', 500, 1120, '2026-12-01 08:00:00', '2026-12-01 20:00:00', 1, 1),
 (2, 1, 2, '2026-12-02', 500, 630.70, '2026-12-02 08:00:00', '2026-12-02 20:00:00', 1, 2),
 (1, 2, 3, '2026-12-01', 300, 390, '2026-12-01 08:00:00', '2026-12-01 20:00:00', 2, 2),
 (2, 2, 3, '2026-12-02', 300, 435, '2026-12-02 08:00:00', '2026-12-02 20:00:00', 2, 2);
-- Shop 3 has not ended 2026-12-02 yet.
INSERT INTO SessionEndDayDetail VALUES (2, '2026-12-01', 1), (2, '2026-12-02', 1), (3, '2026-12-01', 1), (3, '2026-12-02', 0);

-- Receipts: (1,1) dine-in with a member discount, (2,1) take-away at a promotion price paid by
-- Visa, (3,1) voided, (4,1) stock (status 11), (5,1) flexible lunch set with service charge paid
-- by voucher and cash, (1,2) dine-in, (2,2) delivery with a staff discount paid by card.
INSERT INTO OrderTransaction(TransactionID, ComputerID, ShopID, SaleDate, ReceiptID, ReceiptMonth, ReceiptYear, TransactionStatusID,
 DocType, SaleMode, NoCustomer, SessionID, CloseComputerID, TableID, OpenTime, PaidTime, CloseTime, VoidTime, OpenStaffID, PaidStaffID,
 VoidStaffID, VoidReason, VATPercent, TransactionVATable, TransactionVAT, ServiceCharge, ServiceChargeVAT, ReceiptTotalAmount,
 ReceiptDiscount, ReceiptProductRetailPrice, ReceiptSalePrice, ReceiptPayPrice, MemberDiscountID) VALUES
 (1, 1, 2, '2026-12-01', 1, 12, 2026, 2, 8, 1, 2, 1, 1, 1, '2026-12-01 10:15:00', '2026-12-01 10:40:00', '2026-12-01 10:40:00', NULL, 1, 1, 0, NULL, 7, 158.8785, 11.1215, 0, 0, 170, 10, 180, 170, 170, 1),
 (2, 1, 2, '2026-12-01', 2, 12, 2026, 2, 8, 2, 1, 1, 1, 0, '2026-12-01 11:05:00', '2026-12-01 11:20:00', '2026-12-01 11:20:00', NULL, 1, 1, 0, NULL, 7, 28.0374, 1.9626, 0, 0, 30, 10, 40, 30, 30, 0),
 (3, 1, 2, '2026-12-01', 3, 12, 2026, 4, 8, 1, 1, 1, 1, 0, '2026-12-01 12:00:00', NULL, NULL, '2026-12-01 12:10:00', 1, 0, 2, 'Wrong order', 7, 46.7290, 3.2710, 0, 0, 50, 0, 50, 50, 50, 0),
 (4, 1, 2, '2026-12-01', 4, 12, 2026, 11, 8, 1, 0, 1, 1, 0, '2026-12-01 16:00:00', '2026-12-01 16:00:00', '2026-12-01 16:00:00', NULL, 2, 2, 0, NULL, 7, 224.2991, 15.7009, 0, 0, 240, 0, 240, 240, 0, 0),
 (5, 1, 2, '2026-12-02', 1, 12, 2026, 2, 8, 1, 1, 2, 1, 1, '2026-12-02 11:50:00', '2026-12-02 12:45:00', '2026-12-02 12:45:00', NULL, 1, 2, 0, NULL, 7, 122.1495, 8.5505, 10, 0.70, 130.70, 0, 120, 130.70, 130.70, 0),
 (1, 2, 3, '2026-12-01', 1, 12, 2026, 2, 8, 1, 3, 1, 2, 0, '2026-12-01 09:30:00', '2026-12-01 09:50:00', '2026-12-01 09:50:00', NULL, 2, 2, 0, NULL, 7, 84.1121, 5.8879, 0, 0, 90, 0, 90, 90, 90, 0),
 (2, 2, 3, '2026-12-02', 1, 12, 2026, 2, 8, 3, 1, 2, 2, 0, '2026-12-02 13:00:00', '2026-12-02 13:30:00', '2026-12-02 13:30:00', NULL, 2, 2, 0, NULL, 7, 126.1682, 8.8318, 0, 0, 135, 15, 150, 135, 135, 0);

INSERT INTO OrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, Amount, Price, RetailPrice, OrderStatusID, ProductSetType, VATType, SaleMode, PromotionPriceID) VALUES
 (1, 1, 1, 1, 2, 50, 50, 1, 0, 1, 1, 0), (1, 1, 2, 3, 1, 80, 80, 1, 0, 1, 1, 0),
 (2, 1, 1, 2, 1, 40, 40, 1, 0, 1, 2, 10),
 (3, 1, 1, 1, 1, 50, 50, 1, 0, 1, 1, 0),
 (4, 1, 1, 3, 3, 80, 80, 1, 0, 1, 1, 0),
 (5, 1, 1, 4, 1, 120, 120, 1, 7, 1, 1, 0), (5, 1, 2, 5, 1, 0, 0, 1, -1, 1, 1, 0),
 (1, 2, 1, 1, 1, 50, 50, 1, 0, 1, 1, 0), (1, 2, 2, 2, 1, 40, 40, 1, 0, 1, 1, 0),
 (2, 2, 1, 1, 3, 50, 50, 1, 0, 1, 3, 0);
INSERT INTO OrderDiscountDetail(TransactionID, ComputerID, OrderDetailID, TotalPrice, TotalRetailPrice, SalePrice, MemberDiscount, StaffDiscount, PricePromotionDiscount) VALUES
 (1, 1, 1, 100, 100, 90, 10, 0, 0), (1, 1, 2, 80, 80, 80, 0, 0, 0),
 (2, 1, 1, 40, 40, 30, 0, 0, 10),
 (3, 1, 1, 50, 50, 50, 0, 0, 0),
 (4, 1, 1, 240, 240, 240, 0, 0, 0),
 (5, 1, 1, 120, 120, 120, 0, 0, 0), (5, 1, 2, 0, 0, 0, 0, 0, 0),
 (1, 2, 1, 50, 50, 50, 0, 0, 0), (1, 2, 2, 40, 40, 40, 0, 0, 0),
 (2, 2, 1, 150, 150, 135, 0, 15, 0);
INSERT INTO OrderPromotionDiscountDetail VALUES (2, 1, 1, 10, 10, 30);
INSERT INTO OrderSpaProductSetLinkDetail VALUES (5, 1, 2, 1);

INSERT INTO PayDetail(TransactionID, ComputerID, PayDetailID, PayTypeID, SmartcardType, Amount, PaymentVAT) VALUES
 (1, 1, 1, 1, 0, 170, 11.1215), (2, 1, 1, 2, 20, 30, 1.9626), (3, 1, 1, 1, 0, 50, 3.2710),
 (5, 1, 1, 3, 0, 100, 0), (5, 1, 2, 1, 0, 30.70, 2.0084),
 (1, 2, 1, 1, 0, 90, 5.8879), (2, 2, 1, 2, 0, 135, 8.8318),
 (10, 1, 1, 1, 0, 200, 0);
INSERT INTO PayByVoucher VALUES (2, 1, 10);

-- Cash in 500 and out 100 at shop 2 on 2026-12-01, and a deposit of 200 (transaction 10).
INSERT INTO CashOutOrderTransaction VALUES (2, '2026-12-01', 1, 1, 1, 2, 1, 500), (2, '2026-12-01', 1, 1, 2, 2, -1, 100);
INSERT INTO DepositTransaction VALUES (10, 1, 1, 1, 2);

INSERT INTO OrderProcessDetail VALUES
 (2, '2026-12-01', 1, '2026-12-01 10:15:00', '2026-12-01 10:20:00', 2, 1),
 (2, '2026-12-01', 1, '2026-12-01 10:30:00', '2026-12-01 10:32:00', 1, 1);
INSERT INTO KDS_OrderProcessDetail VALUES (3, '2026-12-01', 2, '2026-12-01 09:31:00', '2026-12-01 09:35:00', 1, 2, 1);
