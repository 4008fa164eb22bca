create table txndata (
    rno integer primary key,
    OPDate varchar, TradeDate varchar, TradeTime varchar, MerchantID varchar, StoreID varchar,
    POSID varchar, TradeType varchar, TxnNo varchar, RTxnNo varchar, TradeNo varchar,
    RefundTradeNo varchar, TradeAmt numeric, DebitAmt numeric, RedeemAmt numeric,
    PaymentType varchar, AvailableAmt numeric, RedeemName varchar, IsRep varchar,
    FileDate datetime, SendFlag varchar, SendDate datetime, SendFile varchar, Remark varchar);
