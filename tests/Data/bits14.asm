; Bit set and clear, the bit tests and the counting skips. Results go to 0x20 and up.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        clrf    0x20
        bsf     0x20, 7
        bsf     0x20, 0
        bcf     0x20, 7         ; 0x20 = 0x01
        btfsc   0x20, 1
        bsf     0x21, 0         ; skipped: bit 1 is clear
        btfss   0x20, 0
        bsf     0x21, 1         ; skipped: bit 0 is set
        btfsc   0x20, 0
        bsf     0x21, 2         ; runs: 0x21 = 0x04
        movlw   3
        movwf   0x22
count
        incf    0x23, f         ; runs three times
        decfsz  0x22, f
        goto    count           ; 0x23 = 3
        movlw   0xFE
        movwf   0x24
        incfsz  0x24, f         ; 0xFF, no skip
        incfsz  0x24, f         ; 0x00, skip
        bsf     0x25, 0         ; skipped
        goto    $
        end
